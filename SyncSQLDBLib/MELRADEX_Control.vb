' Holds one named, described item whose value sits in typed slots (currency, date, float, two
' integers, string), plus who last altered it and when.
Imports WelreRix

Public Class MELRADEX_Control

    Sub New()
    End Sub

    Property AlterDate As Date
    Property AlterUser As String
    Property CurrencyValue As Decimal
    Property DateValue As Date
    Property FloatValue As Double
    Property Integer2Value As Integer
    Property IntegerValue As Integer
    Property ItemDescription As String
    Property ItemName As String
    Property StringValue As String

End Class
