' Converts values from sync-log rows into display text and icons for WPF bindings. The schedule
' and relation converters read names from shared typed tables in cSyncDBAccess.Tables, and they
' initialise and fill a table through cSyncDBAccess only when it holds no rows, so later
' conversions reuse the loaded rows. The image converter picks an icon from the application's
' resources by event severity and, for received actions, by event category. The path and severity
' converters only format their inputs. Every ConvertBack throws, so these converters work only in
' one-way bindings.
Imports System.Globalization
Imports System.Windows
Imports DorleTra
Imports SyncDBLib

#Region "Converter"
Public Class ScheduleIdConverter
    Implements System.Windows.Data.IValueConverter

    ''' <summary>
    ''' CInt turns a null value into 0, so an unbound id gives an empty string rather than an error.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim iValue As Integer
        Dim result As Object

        iValue = CInt(value)
        Select Case iValue
            ' The ids -1 and 0 mean no schedule and return early without touching the table. Other
            ' negative ids such as -5 still go through the lookup.
            Case -1, 0
                result = ""
            Case Else
                ' An empty row collection is the only test for whether the table has been loaded.
                ' If the source has no schedules, initialisation and filling repeat on every
                ' conversion.
                If cSyncDBAccess.Tables.Schedules.Rows.Count = 0 Then
                    cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.Schedules, False, False, "")
                    cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.Schedules, False, 0)
                End If
                ' This lookup works on the typed table's key column and returns Nothing for an
                ' unknown id. For example, id 42 with no matching row shows as an empty string.
                Dim Row As DBTables.SchedulesRow = cSyncDBAccess.Tables.Schedules.FindByScheduleId(iValue)
                If Row Is Nothing Then
                    result = ""
                Else
                    result = Row.ScheduleName
                End If
        End Select

        Return result
    End Function

    ''' <summary>
    ''' The schedule name cannot be mapped back to an id, so conversion is one-way.
    ''' </summary>
    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class

Public Class RelationIdConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim iValue As Integer
        Dim result As Object

        iValue = CInt(value)
        result = ""
        ' Only positive ids are looked up, and zero or any negative id stays as the empty string.
        ' The table is filled lazily in the same way as for schedules.
        If iValue > 0 Then
            If cSyncDBAccess.Tables.RelationRoots.Rows.Count = 0 Then
                cSyncDBAccess.DataAdapterInit(cSyncDBAccess.Tables.RelationRoots, False, False, "")
                cSyncDBAccess.DataAdapterFill(cSyncDBAccess.Tables.RelationRoots, False, 0)
            End If
            Dim Row As DBTables.RelationRootsRow = cSyncDBAccess.Tables.RelationRoots.FindByRelationId(iValue)
            If Row IsNot Nothing Then
                result = Row.RelationName
            End If
        End If

        Return result
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class

Public Class JobLogImageConverter
    Implements System.Windows.Data.IMultiValueConverter

    ''' <summary>
    ''' values(0) carries the severity and values(1) the category, in the order of the
    ''' MultiBinding's child bindings.
    ''' </summary>
    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Dim Severity As MELRADEXCommon.EventSeverity
        Dim Category As MELRADEXCommon.EventCategory
        Dim image As System.Windows.Controls.Viewbox

        ' UnsetValue appears while the binding has not resolved. Returning Nothing leaves the cell
        ' without an image.
        If values(0) Is DependencyProperty.UnsetValue Then
            Return Nothing
        End If

        Severity = CType(values(0), MELRADEXCommon.EventSeverity)
        Select Case Severity
            ' The three warning-and-above severities share one alert icon.
            Case MELRADEXCommon.EventSeverity.ExtWarning, MELRADEXCommon.EventSeverity.ExtError, MELRADEXCommon.EventSeverity.ExtFatal
                image = CType(System.Windows.Application.Current.Resources("AlertIcon"), System.Windows.Controls.Viewbox)
            Case MELRADEXCommon.EventSeverity.ActionExecuted
                image = CType(System.Windows.Application.Current.Resources("ActionExceptionIcon"), System.Windows.Controls.Viewbox)
            Case MELRADEXCommon.EventSeverity.ActionReceived
                ' The category is read only for received actions, so values(1) may stay unresolved
                ' for every other severity without effect.
                If values(1) Is DependencyProperty.UnsetValue Then
                    Return Nothing
                End If
                Category = CType(values(1), MELRADEXCommon.EventCategory)
                Select Case Category
                    Case MELRADEXCommon.EventCategory.Add
                        image = CType(System.Windows.Application.Current.Resources("ActionAddIcon"), System.Windows.Controls.Viewbox)
                    Case MELRADEXCommon.EventCategory.Replace
                        image = CType(System.Windows.Application.Current.Resources("ActionReplaceIcon"), System.Windows.Controls.Viewbox)
                    Case MELRADEXCommon.EventCategory.Delete
                        image = CType(System.Windows.Application.Current.Resources("ActionDeleteIcon"), System.Windows.Controls.Viewbox)
                    Case MELRADEXCommon.EventCategory.Alter
                        image = CType(System.Windows.Application.Current.Resources("ActionAlterIcon"), System.Windows.Controls.Viewbox)
                    Case MELRADEXCommon.EventCategory.ArchiveAdd
                        image = CType(System.Windows.Application.Current.Resources("ActionArchiveAddIcon"), System.Windows.Controls.Viewbox)
                    Case MELRADEXCommon.EventCategory.ArchiveDelete
                        image = CType(System.Windows.Application.Current.Resources("ActionArchiveDeleteIcon"), System.Windows.Controls.Viewbox)
                    Case MELRADEXCommon.EventCategory.ArchiveAlter
                        image = CType(System.Windows.Application.Current.Resources("ActionArchiveAlterIcon"), System.Windows.Controls.Viewbox)
                    ' A received action with any other category gets no icon.
                    Case Else
                        Return Nothing
                End Select
            ' Any severity not listed above, for example Debug or Info, shows no icon.
            Case Else
                Return Nothing
        End Select

        ' This is the Viewbox instance taken from the application's resources, not a newly built
        ' one.
        Return image
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class
Public Class PathConverter
    Implements System.Windows.Data.IMultiValueConverter

    ''' <summary>
    ''' Joins a type label and a file or folder text. For example, "Doc" and "reports\a.txt" give
    ''' "[Doc] reports\a.txt".
    ''' </summary>
    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        Dim Type As String
        Dim FileAndFolder As String

        ' Both bindings are checked for an unresolved value.
        If values(0) Is DependencyProperty.UnsetValue OrElse values(1) Is DependencyProperty.UnsetValue Then
            Return ""
        End If
        ' CStr of a null value yields Nothing, and concatenating "" turns it into an empty string
        ' before the length test.
        Type = CStr(values(0)) & ""
        FileAndFolder = CStr(values(1)) & ""

        ' With an empty type label, the file-and-folder text is returned bare, with no empty
        ' brackets.
        If Len(Type) > 0 Then
            Return String.Format("[{0}] {1}", Type, FileAndFolder)
        Else
            Return FileAndFolder
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class
Public Class EventSeverityConverter
    Implements System.Windows.Data.IValueConverter

    ''' <summary>
    ''' Each known severity maps to a localized text that MELRADEX_Msg looks up by message number.
    ''' An unknown value yields an empty string.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Select Case CType(value, MELRADEXCommon.EventSeverity)
            Case MELRADEXCommon.EventSeverity.Debug
                Return MELRADEXCommonSource.MELRADEX_Msg(5387)
            Case MELRADEXCommon.EventSeverity.Info
                Return MELRADEXCommonSource.MELRADEX_Msg(5388)
            Case MELRADEXCommon.EventSeverity.ActionReceived
                Return MELRADEXCommonSource.MELRADEX_Msg(5389)
            Case MELRADEXCommon.EventSeverity.ActionExecuted
                Return MELRADEXCommonSource.MELRADEX_Msg(5390)
            Case MELRADEXCommon.EventSeverity.ExtWarning
                Return MELRADEXCommonSource.MELRADEX_Msg(5391)
            Case MELRADEXCommon.EventSeverity.ExtError
                Return MELRADEXCommonSource.MELRADEX_Msg(5392)
            Case MELRADEXCommon.EventSeverity.ExtFatal
                Return MELRADEXCommonSource.MELRADEX_Msg(5393)
            Case Else
                Return ""
        End Select
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function
End Class
#End Region

Partial Public Class Application
    Inherits System.Windows.Application

End Class
