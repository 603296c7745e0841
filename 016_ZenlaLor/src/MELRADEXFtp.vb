''' <summary>
''' The FTP/SFTP connections of the file-IO service (the first commit names the class but lacks it).
''' Its members (GetFTPConnection, Connect, FileExists, OpenFile, ...) are still to be written from
''' their callers, on FluentFTP and SSH.NET.
''' </summary>
Friend Class MELRADEXFtp
End Class
