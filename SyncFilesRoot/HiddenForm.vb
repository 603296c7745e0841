' Provides one shared default instance of a form whose closing handler turns a Windows shutdown
' into a cancellation of the running sync job. DefInstance builds the instance on demand, and the
' constructor registers itself only during that build or when its type declares the assembly entry
' point.
Option Strict Off
Option Explicit On

Imports DorleTra

Namespace SyncFilesRoot
Friend Class HiddenForm
    Inherits System.Windows.Forms.Form
    Const ModuleName As String = "FSPIHidden"

    Private Shared m_vb6FormDefInstance As HiddenForm
    Private Shared m_InitializingDefInstance As Boolean

    Public Sub New()
        MyBase.New()
        If m_vb6FormDefInstance Is Nothing Then
            If m_InitializingDefInstance Then
                m_vb6FormDefInstance = Me
            Else
                Try
                    ' If the assembly has no entry point, EntryPoint is Nothing, the resulting
                    ' exception is swallowed, and no default instance is set.
                    If System.Reflection.Assembly.GetExecutingAssembly().EntryPoint.DeclaringType Is Me.GetType() Then
                        m_vb6FormDefInstance = Me
                    End If
                Catch
                End Try
            End If
        End If
        InitializeComponent()
    End Sub

    Public Shared Property DefInstance() As HiddenForm
        Get
            ' A disposed form is replaced, so access after the form closes returns a fresh one.
            If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
                ' The flag makes the constructor store itself as the default instance.
                m_InitializingDefInstance = True
                m_vb6FormDefInstance = New HiddenForm()
                m_InitializingDefInstance = False
            End If
            DefInstance = m_vb6FormDefInstance
        End Get
        Set(ByVal Value As HiddenForm)
            m_vb6FormDefInstance = Value
        End Set
    End Property

    ''' <summary>
    ''' Event handler for the form closing event.
    ''' </summary>
    Private Sub FSPIHidden_Closing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Dim SPI_RoutineNumber As Integer
        Try
            SPI_RoutineNumber = cSPI.SPI_RoutinePush("FSPIHidden.FSPIHidden_Closing", -2)

            ' Acts only on a Windows shutdown that arrives before any termination was requested.
            If eventArgs.CloseReason = System.Windows.Forms.CloseReason.WindowsShutDown AndAlso Not TerminateProg AndAlso Not cSPI.MELRADEX_TerminateProgram Then
                cSPI.cSPILog.InsertMsg("System shutdown signaled. SyncStatus=" & cSyncCommon.SyncStatus.ToString, True, True)
                SystemShutdown = True
                CanceledBy = "System"
                CanceledFrom = MachineName.LocalMachine.ComputerName
                cSyncWatch.CancelJob(SyncCommonLib.SyncCommon.SyncStsTypes.ShuttingDown)
            End If

        Catch ex As Exception
            SPI_AssertErrAttach(ex, "", "")
        Finally
            ' Pops in Finally so the routine stack stays balanced even when an error is attached.
            cSPI.SPI_RoutinePop(SPI_RoutineNumber)
        End Try
    End Sub
End Class
End Namespace
