' Holds the theme, main window and configuration object as module-wide fields that any project
' code can read.
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls

Imports DorleTra
Imports SPIComConfigLib

Module AgentConfigGlobals
    Public g_WPFThemes As GalbeTec.WPFTheme

    ''' <summary>
    ''' Each field is Nothing until something assigns it, so callers should check first.
    ''' </summary>
    Public g_MainWindow As MainWindow
    Public g_clsSPIComConfig As MELRADEXComConfigLib.MELRADEXComConfig
End Module
