' Holds the shared state used across the log viewer, a bindable severity filter item, and the
' keyboard commands for its menus. The module's fields are set elsewhere and read by windows such
' as the export dialog, which uses cAdoNet, g_ExecId and g_WPFThemes. g_WPFThemes starts as
' Nothing, so it must be assigned before any window's handlers run, including their error paths.
' MenuCommands builds its commands once, in its shared constructor, on first access.
Imports DorleTra.SPICommon
Imports SyncCommonLib.SyncCommon

Imports System.Reflection
Imports System.ComponentModel
Imports System.Windows.Input
Imports GalbeTec

Module Globals
   Private Const ModuleName As String = "Globals"

   Friend cSyncCommon As SyncCommonLib.SyncCommon
   Friend cSyncDBAccess As SyncDBLib.SyncDBAccess
   Friend cAdoNet As SPIAdoNet
   ''' <summary>
   ''' Zero means no current execution; the export dialog disables single-execution export in that
   ''' case.
   ''' </summary>
   Public g_ExecId As Integer
   Public g_MainLogForm As SyncLog        'Reference to the current main form
   Friend g_MaxLines As Integer = 10000
   Friend g_WPFThemes As WPFTheme = Nothing

End Module

''' <summary>
''' A filter choice that pairs display text with a severity and raises PropertyChanged on each set
''' so bound controls refresh.
''' </summary>
Public Class LevelOfDetailsFilterItem
   Implements System.ComponentModel.INotifyPropertyChanged
   Implements IEquatable(Of LevelOfDetailsFilterItem)

   Private m_DisplayText As String
   Public Property DisplayText() As String
      Get
         Return m_DisplayText
      End Get
      Set(value As String)
         m_DisplayText = value
         RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("DisplayText"))
      End Set
   End Property

   Private m_Value As SPICommon.EventSeverity
   Public Property Value() As SPICommon.EventSeverity
      Get
         Return m_Value
      End Get
      Set(value As SPICommon.EventSeverity)
         m_Value = value
         RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Value"))
      End Set
   End Property

   Public Event PropertyChanged(obj As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

   ''' <summary>
   ''' Equality looks only at Value, so items with the same severity but different DisplayText
   ''' compare equal; other must not be Nothing, since its Value is read directly.
   ''' </summary>
   Public Overloads Function Equals(other As LevelOfDetailsFilterItem) As Boolean Implements IEquatable(Of LevelOfDetailsFilterItem).Equals
      Dim blnEqual As Boolean = False
      If other.Value = Value Then
         blnEqual = True
      End If

      Return blnEqual
   End Function
End Class

Public Class MenuCommands
   Public Shared Property SwitchDatabase As RoutedUICommand
   Public Shared Property CopyDetails As RoutedUICommand
   Public Shared Property Refresh As RoutedUICommand

   ''' <summary>
   ''' Runs once before any shared command is first used, so each command and its gestures are
   ''' created a single time.
   ''' </summary>
   Shared Sub New()
      Dim _CopyDetails As New InputGestureCollection()
      ' The third argument is only the gesture's display text; Ctrl plus C is what triggers the
      ' command.
      _CopyDetails.Add(New KeyGesture(Key.C, ModifierKeys.Control, "Ctrl+C"))
      CopyDetails = New RoutedUICommand(SPI_Msg(5377), SPI_Msg(5378), GetType(MenuCommands), _CopyDetails)

      Dim _Refresh As New InputGestureCollection()
      _Refresh.Add(New KeyGesture(Key.F5, ModifierKeys.None, "F5"))
      Refresh = New RoutedUICommand("Refresh", "refresh", GetType(MenuCommands), _Refresh)

      ' Passing Nothing gives this command no keyboard shortcut, so it can be invoked only through
      ' its menu item or code.
      SwitchDatabase = New RoutedUICommand("Switch Database...", "SwitchDatabase", GetType(MenuCommands), Nothing)
   End Sub
End Class
