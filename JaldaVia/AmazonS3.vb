Option Strict On
Option Explicit On

Imports System.IO
Imports MELRADEXFileIOShared
Imports Amazon.S3.Model

''' <summary>
''' The Amazon S3 account of a path: its keys and its region, like AzureStorageAccountProfile
''' beside it.
''' </summary>
Public Class AmazonS3Profile
    ''' <summary>The secret access key.</summary>
    Public Property AccessKey As String
    ''' <summary>The access key id.</summary>
    Public Property AccessKeyId As String
    ''' <summary>The region's system name ("us-east-1"); empty for the SDK's default.</summary>
    Public Property RegionName As String
End Class

''' <summary>
''' The S3 objects of the file-IO service (016 FileTask and FileIOItem use them) on the AWS SDK:
''' bucket and object existence, deletes, and the streams that an item reads or writes. A path's
''' root begins with its bucket; the rest of the root, the subfolder and the file name make the
''' object's key.
''' </summary>
Public Class AmazonS3
    Private Const ModuleName As String = "AmazonS3"

    Private ReadOnly m_Client As Amazon.S3.AmazonS3Client

    Public Sub New(ByVal Profile As AmazonS3Profile, ByVal Common As DorleTra.MELRADEXCommon)
        Dim PushLevel As Integer
        cMELRADEX = Common
        Try
            PushLevel = cMELRADEX.MELRADEX_RoutinePush(ModuleName & ".New", -2)
            Dim Credentials As New Amazon.Runtime.BasicAWSCredentials(If(Profile.AccessKeyId, ""), If(Profile.AccessKey, ""))
            If String.IsNullOrEmpty(Profile.RegionName) Then
                m_Client = New Amazon.S3.AmazonS3Client(Credentials)
            Else
                m_Client = New Amazon.S3.AmazonS3Client(Credentials, Amazon.RegionEndpoint.GetBySystemName(Profile.RegionName))
            End If
        Catch exp As Exception
            MELRADEX_AssertErrAttach(exp, "", "")
            Throw
        Finally
            cMELRADEX.MELRADEX_RoutinePop(PushLevel)
        End Try
    End Sub

    ''' <summary>The object key of a file of a path: the root after its bucket, the subfolder and the name, with "/" between them.</summary>
    Public Shared Function S3FileName(ActnPath As ActionPath, Subfolder As String, FileName As String) As String
        Dim Root As String = If(ActnPath.RootPath, "")
        Dim BucketEnd As Integer = Root.IndexOf("\"c)
        Dim Parts As New List(Of String)
        If BucketEnd >= 0 Then Parts.Add(Root.Substring(BucketEnd + 1))
        Parts.Add(If(Subfolder, ""))
        Parts.Add(If(FileName, ""))
        Return String.Join("/", Parts.Select(Function(p) p.Replace("\"c, "/"c).Trim("/"c)).Where(Function(p) p.Length > 0))
    End Function

    ''' <summary>True when the bucket can be reached; a bucket that does not exist ends in the SDK's exception.</summary>
    Public Function BucketExists(BucketName As String) As Boolean
        m_Client.GetBucketLocation(BucketName)
        Return True
    End Function

    Public Function S3FileExists(BucketName As String, Key As String) As Boolean
        Try
            m_Client.GetObjectMetadata(BucketName, Key)
            Return True
        Catch ex As Amazon.S3.AmazonS3Exception When ex.StatusCode = Net.HttpStatusCode.NotFound
            Return False
        End Try
    End Function

    Public Sub DeleteFile(BucketName As String, Key As String)
        m_Client.DeleteObject(BucketName, Key)
    End Sub

    ''' <summary>Deletes a folder's marker object; a truncating delete deletes every object under the folder too.</summary>
    Public Sub DeleteFolder(BucketName As String, FolderName As String, TruncateDelete As Boolean)
        Dim Prefix As String = FolderName.Replace("\"c, "/"c).Trim("/"c) & "/"
        If TruncateDelete Then
            Dim Request As New ListObjectsV2Request With {.BucketName = BucketName, .Prefix = Prefix}
            Do
                Dim Response As ListObjectsV2Response = m_Client.ListObjectsV2(Request)
                If Response.S3Objects IsNot Nothing AndAlso Response.S3Objects.Count > 0 Then
                    Dim Delete As New DeleteObjectsRequest With {.BucketName = BucketName}
                    For Each Item In Response.S3Objects
                        Delete.AddKey(Item.Key)
                    Next
                    m_Client.DeleteObjects(Delete)
                End If
                If Not Response.IsTruncated.GetValueOrDefault() Then Exit Do
                Request.ContinuationToken = Response.NextContinuationToken
            Loop
        End If
        m_Client.DeleteObject(BucketName, Prefix)
    End Sub

    ''' <summary>The object's data, to read: kept in a temporary file (deleted when closed), so that its length and position are known as a file's are.</summary>
    Public Function OpenRead(BucketName As String, Key As String) As Stream
        Using Response As GetObjectResponse = m_Client.GetObject(BucketName, Key)
            Dim Data As New FileStream(Path.GetTempFileName(), FileMode.Create, FileAccess.ReadWrite, FileShare.None, 65536, FileOptions.DeleteOnClose)
            Response.ResponseStream.CopyTo(Data)
            Data.Position = 0
            Return Data
        End Using
    End Function

    ''' <summary>A stream whose data becomes the object when it is closed (it is kept in a temporary file till then).</summary>
    Public Function OpenWrite(BucketName As String, Key As String) As Stream
        Return New UploadStream(m_Client, BucketName, Key)
    End Function

    ''' <summary>Data for a new object, kept in a temporary file and put to S3 on close.</summary>
    Private Class UploadStream
        Inherits Stream

        Private ReadOnly m_Client As Amazon.S3.AmazonS3Client
        Private ReadOnly m_BucketName As String
        Private ReadOnly m_Key As String
        Private ReadOnly m_Data As FileStream
        Private m_Closed As Boolean

        Public Sub New(Client As Amazon.S3.AmazonS3Client, BucketName As String, Key As String)
            m_Client = Client
            m_BucketName = BucketName
            m_Key = Key
            m_Data = New FileStream(Path.GetTempFileName(), FileMode.Create, FileAccess.ReadWrite, FileShare.None, 65536, FileOptions.DeleteOnClose)
        End Sub

        Public Overrides ReadOnly Property CanRead As Boolean = False
        Public Overrides ReadOnly Property CanSeek As Boolean = False
        Public Overrides ReadOnly Property CanWrite As Boolean = True
        Public Overrides ReadOnly Property Length As Long
            Get
                Return m_Data.Length
            End Get
        End Property
        Public Overrides Property Position As Long
            Get
                Return m_Data.Position
            End Get
            Set(value As Long)
                Throw New NotSupportedException()
            End Set
        End Property
        Public Overrides Sub Flush()
            m_Data.Flush()
        End Sub
        Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
            Throw New NotSupportedException()
        End Function
        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function
        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub
        Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
            m_Data.Write(buffer, offset, count)
        End Sub
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso Not m_Closed Then
                m_Closed = True
                Try
                    m_Data.Position = 0
                    m_Client.PutObject(New PutObjectRequest With {.BucketName = m_BucketName, .Key = m_Key, .InputStream = m_Data, .AutoCloseStream = False})
                Finally
                    m_Data.Dispose()
                End Try
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Class
