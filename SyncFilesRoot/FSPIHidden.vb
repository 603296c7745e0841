' A hidden form that acts as a message window: its WndProc forwards RAS dial event messages to
' RasDialFunc1, and its closing handler reacts to Windows shutdown by recording who cancelled and
' asking SyncWatch to cancel the running job. A shared default instance is kept in
' m_vb6FormDefInstance and is reached through DefInstance.
Option Strict On
Option Explicit On
Imports SPISyncUtilLib.MSPI
Imports SyncCommonLib.SyncCommon.SyncStsTypes
Imports SyncFileTaskLib.CopyFiles
Imports SyncLicenseLib.SyncLicense
Imports SyncUtilLib.MSync
Imports VB = Microsoft.VisualBasic

Namespace SyncFilesRoot

	Friend Class FSPIHidden
		Inherits System.Windows.Forms.Form

		Private Const ModuleName As String = "FSPIHidden"

		Public Sub New()
			MyBase.New()
			' A new form becomes the shared default only if none exists yet, either because the
			' DefInstance getter is building it or because this type declares the entry point. Any
			' exception from the entry-point check is swallowed.
			If m_vb6FormDefInstance Is Nothing Then
				If m_InitializingDefInstance Then
					m_vb6FormDefInstance = Me
				Else
					Try
						'For the start-up form, the first instance created is the default instance.
						If System.Reflection.Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.GetType Then
							m_vb6FormDefInstance = Me
						End If
					Catch
					End Try
				End If
			End If
			'This call is required by the Windows Form Designer.
			InitializeComponent()
		End Sub

#Region "Upgrade Support "
		Private Shared m_vb6FormDefInstance As FSPIHidden
		Private Shared m_InitializingDefInstance As Boolean
		Public Shared Property DefInstance() As FSPIHidden
			Get
				' A missing or disposed default is rebuilt here, and the flag makes the
				' constructor adopt the new form.
				If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
					m_InitializingDefInstance = True
					m_vb6FormDefInstance = New FSPIHidden()
					m_InitializingDefInstance = False
				End If
				DefInstance = m_vb6FormDefInstance
			End Get
			Set(ByVal Value As FSPIHidden)
				m_vb6FormDefInstance = Value
			End Set
		End Property
#End Region

		' ***************************************************************************************************************
		' Handle RAS dial event messages.
		' ***************************************************************************************************************
		Protected Overrides Sub WndProc(ByRef e As System.Windows.Forms.Message)
			' Base handling always runs first, so once TerminateProg is set the form still handles
			' every message but stops forwarding dial events.
			MyBase.WndProc(e)

			If TerminateProg Then Exit Sub

			Select Case e.Msg

				Case WMsgRASDIALEVENT, &HCCCD

					' The message number and both parameters go to RasDialFunc1 as Int32 values,
					' with a zero handle.
					RasDialFunc1(IntPtr.Zero, e.Msg, e.WParam.ToInt32, e.LParam.ToInt32, 0)
					Exit Sub
			End Select

		End Sub

		' ***************************************************************************************************************
		'
		' Procedure:  FSPIHidden_Closing
		'
		' Purpose:  This event is triggered by the system when the system is being shutdown.  Sets a flag and tell the SyncWatch to cancel any
		' jobs running.
		'
		' ***************************************************************************************************************
		Private Sub FSPIHidden_Closing(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
			Dim lRetVal As Integer

			Try
				' The value returned by the push is handed to the pop in Finally, so the pop runs
				' even when an exception is thrown.
				lRetVal = cSPI.SPI_RoutinePush(ModuleName & ".FSPIHidden_Closing", -2)

				If eventArgs.CloseReason = CloseReason.WindowsShutDown Then
					' Only a Windows shutdown that arrives before TerminateProg is set is logged
					' and cancels the job; any other close reason does nothing.
					If Not TerminateProg Then
						cSPI.cSPILog.InsertMsg("System shutdown signaled. SyncStatus=" & cSyncCommon.SyncStatus.ToString, True, True)

						SystemShutdown = True
						CanceledBy = "System"
						CanceledFrom = cSPI.SPI_GetComputerName

						SyncWatch.CancelJob(Canceled)
					End If
				End If

			Catch ex As Exception
				SPI_AssertErrAttach(ex, "", "")
			Finally
				cSPI.SPI_RoutinePop(lRetVal)
			End Try

		End Sub
	End Class
End Namespace
