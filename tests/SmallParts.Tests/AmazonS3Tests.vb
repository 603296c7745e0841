Imports Xunit
Imports DorleTra
Imports MELRADEXFileIOShared
Imports JaldaVia

''' <summary>005 JaldaVia: the S3 objects of the file-IO service, on the AWS SDK.</summary>
<Collection("cMELRADEX")>
Public Class AmazonS3Tests

    ''' <summary>The common instance, behind the signature check that our unsigned build fails by design.</summary>
    Private Shared Function RefusedCommon() As MELRADEXCommon
        If Not IsMELRADEXCommonInitialized Then
            Try
                Dim c As New MELRADEXCommon("SmallPartsTests", MELRADEXCommon.ProductIds.None, "1.0", MELRADEXCommon.MELRADEX_AssemblyFileVersion(), False)
            Catch ex As Exception
            End Try
        End If
        Return cMELRADEX
    End Function

    ''' <summary>An object's key is the root after its bucket, the subfolder and the name, with "/" between them.</summary>
    <Fact>
    Public Sub S3FileName_RootAfterBucket_Subfolder_Name()
        Dim Path As New ActionPath With {.RootPath = "bucket1\archive\2024"}
        Assert.Equal("archive/2024/docs/sub/a b.txt", AmazonS3.S3FileName(Path, "\docs\sub\", "a b.txt"))
        Path.RootPath = "bucket1"
        Assert.Equal("docs/a b.txt", AmazonS3.S3FileName(Path, "docs", "a b.txt"))
        Assert.Equal("a b.txt", AmazonS3.S3FileName(Path, "", "a b.txt"))
    End Sub

    ''' <summary>Without a network a call reaches the SDK and ends in its own error.</summary>
    <Fact>
    Public Sub DeleteFile_WithoutNetwork_EndsInTheSdksError()
        Dim S3 As New AmazonS3(New AmazonS3Profile With {.AccessKeyId = "AKIDEXAMPLE", .AccessKey = "secret", .RegionName = "us-east-1"}, RefusedCommon())
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() S3.DeleteFile("bucket1", "docs/a.txt"))
        Assert.IsAssignableFrom(Of Amazon.Runtime.AmazonServiceException)(ex)
    End Sub
End Class
