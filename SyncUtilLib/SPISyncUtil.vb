' Sets up the sync utility from a shared SPICommon instance and a WPF theme object held in
' g_WPFThemes. Each constructor wraps its work in a routine trace push and pop, and reports any
' exception through SPI_AssertErrAttach before rethrowing it. Construction fails when a user
' interface is expected but no theme is available.
Imports DorleTra.CommonFile
Imports System.Windows.Forms
Imports Telerik.Windows.Controls
Imports System.Windows
Imports PelneVex
Imports System.Windows.Threading
Imports DorleTra
Imports DorleTra.Vault
Imports SyncUtilLib.SPISyncUtil
Imports DorleTra.SPICommon
Imports SyviRel
Imports SyviRel.SPIDBStructsBase
Imports SyviRel.SPIDBStructsV5
Imports SyviRel.SPIDBStructs
Imports SyncCommonLib.SyncCommonClasses
Imports SyncCommonLib.SyncVersion5Enums
Imports SyncSQLDBLib.SyncSQLDB
Imports SyncUtilLib.Globals
Imports System.Windows.Window
Imports System.ComponentModel
Imports SyncSQLDBLib
Imports QuaroTo.SPIServerSetSource
Imports SPIFileIOShared
Imports System.Reflection
Imports DorleTra.SPICommonSource
Imports QuaroTo

Partial Public Class MELRADEXSyncUtil
    Implements IDisposable


    Private Const ModuleName = "SPISyncUtil"
    Private m_AbortSyncOpen As Boolean
    Private m_ChangeSyncOpen As Boolean
    Private m_TraceRequested As Boolean
    Private WithEvents m_UpgradeDatabase As BackgroundWorker
    Private m_V7DefaultAlertThreshold As SPICommon.EventSeverity = SPICommon.EventSeverity.Error
    ' migrate DefaultAlert filters to Alert Server
    Private m_V7DefaultAlertName As String = ""
    ' store with alert name for notificaiton to alert targets
    Private m_LocalAgentId As Integer
    ''' <summary>
    ''' This constructor only succeeds when NoUserInterface is True, and it then builds its own
    ''' theme instance rather than taking one from the caller.
    ''' </summary>
    Public Sub New(clsSPI As SPICommon)
        'deprecated constructor without a themes class passed in.
        cSPI = clsSPI
        Dim cFuncTrace As Integer
        Try
            ' The returned handle goes to SPI_RoutinePop in Finally, so the trace entry is removed
            ' even when construction throws.
            cFuncTrace = cSPI.SPI_RoutinePush(ModuleName & "." & MethodBase.GetCurrentMethod().Name, -2)
            cSPI.TraceDLLVersion()

            If cSPI.NoUserInterface = False Then Throw New ApplicationException("A reference to GalbeTec.WPFTheme must be passed to SPISyncUtil if there is a user interface. ")

            ' This line is reached only when there is no user interface, so the theme is created
            ' with Nothing and an empty string.
            g_WPFThemes = New GalbeTec.WPFTheme(cSPI, Nothing, "")
        Catch ex As Exception
            SPI_AssertErrAttach(ex, String.Empty, "")
            ' Rethrowing makes construction still fail for the caller after the error details have
            ' been attached.
            Throw
        Finally
            cSPI.SPI_RoutinePop(cFuncTrace)
        End Try
    End Sub

    Public Sub New(clsSPI As SPICommon, ThemesClass As GalbeTec.WPFTheme)
        cSPI = clsSPI
        Dim cFuncTrace As Integer
        Try
            cFuncTrace = cSPI.SPI_RoutinePush(ModuleName & "." & MethodBase.GetCurrentMethod().Name, -2)
            cSPI.TraceDLLVersion()

            ' The theme is assigned before the check, so g_WPFThemes may legitimately be Nothing
            ' when no theme is passed and there is no user interface.
            g_WPFThemes = ThemesClass
            If ThemesClass Is Nothing AndAlso cSPI.NoUserInterface = False Then Throw New ApplicationException("A reference to GalbeTec.WPFTheme must be passed to SPISyncUtil if there is a user interface. ")
            MELRADEX_MsgToken(&HF416D8AC6458E313L, True)

        Catch ex As Exception
            SPI_AssertErrAttach(ex, String.Empty, "")
            Throw
        Finally
            cSPI.SPI_RoutinePop(cFuncTrace)
        End Try
    End Sub
End Class
