' Wraps one storage account profile for container, blob and folder operations, which take the
' container and blob names as separate arguments. The constructor first stores the shared common
' object. It then pushes a trace routine level named after this module and method, traces the DLL
' version, keeps the profile and calls CreateClient. Any exception on that path gets error context
' attached and is rethrown. The routine level is popped whether construction succeeds or fails.
Option Strict On
Option Explicit On

Imports PelneVex.MELRADEXEnums
Imports MELRADEXFileIOShared
Imports Microsoft.WindowsAzure.Storage.Blob

Public Class AzureBlobStorage
    Private Const ModuleName As String = "AzureBlobStorage"

    ''' <summary>
    ''' Set once by the constructor and stays Nothing until then.
    ''' </summary>
    Private m_Profile As AzureStorageAccountProfile = Nothing

    Public Shared Function BlobFileName(ActnPath As ActionPath, Subfolder As String, FileName As String) As String
        Return ""
    End Function

    Public Sub New(ByVal Common As DorleTra.MELRADEXCommon, ByVal ServerProf As AzureStorageAccountProfile)
        Dim PushLevel As Integer
        ' Assigned outside the Try so the Finally block can still call the pop on it when the push
        ' itself fails.
        cMELRADEX = Common
        Try
            ' The returned level is what the Finally block hands back to the pop; if the push
            ' throws, PushLevel keeps its default of 0.
            PushLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName & "." & System.Reflection.MethodBase.GetCurrentMethod().Name, -2)
            cMELRADEX.TraceDLLVersion()

            m_Profile = ServerProf
            CreateClient()
        Catch exp As Exception
            MELRADEX_AssertErrAttach(exp, "", "")
            ' A bare Throw rethrows the same exception with its original stack trace, after the
            ' context above has been attached.
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PushLevel)
        End Try
    End Sub

    Public Sub CreateContainer(ContainerName As String)

    End Sub

    Public Sub DeleteContainer(ContainerName As String)

    End Sub

    Public Function ValidateContainer(ContainerName As String) As Boolean
        Throw New NotSupportedException()
    End Function

    Public Sub EnumerateAzure(ByRef Request As BrowseRequest)

    End Sub

    Public Sub EnumerateContainers(ByRef Request As BrowseRequest)

    End Sub

    Private Sub EnumerateContainer(Request As BrowseRequest)
        Throw New NotSupportedException()
    End Sub

    Public Enum BlobType
        dummy = 0
    End Enum


    Public Function GetBlockBlobReference(ContainerName As String, BlobName As String) As CloudBlockBlob
        Throw New NotSupportedException()
    End Function

    Public Function DeleteBlob(ContainerName As String, BlobName As String) As Boolean
        Throw New NotSupportedException()
    End Function

    Public Function GetBlobStream(ContainerName As String, BlobName As String, BlobType As BlobType, AccessType As AccessFlags, BufSize As Integer) As System.IO.Stream
        Throw New NotSupportedException()
    End Function

    Public Function BlobExists(ContainerName As String, BlobName As String) As Boolean
        Throw New NotSupportedException()
    End Function

    Private Sub CreateClient()

    End Sub

    Public Sub DeleteFolder(ByVal BucketName As String, ByVal FolderName As String, ByVal TruncateDelete As Boolean)
        Throw New NotSupportedException()
    End Sub

    Public Sub DeleteBlobsInFolder(ByVal ContainerName As String, ByVal FolderName As String, ByRef NeedsRetry As Boolean)
        Throw New NotSupportedException()
    End Sub

End Class
