' The status window's (030) names of the two empty dates.
Partial Public Class MELRADEXCommon
    ''' <summary>A date never set (DateZero).</summary>
    Public Const DateNothing As Date = DateZero
    ''' <summary>The empty date as the database and the services carry it: times after it are set.</summary>
    Public Const DateNullValue As Date = DBDateZero
End Class
