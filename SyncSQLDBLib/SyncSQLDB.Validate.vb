Imports System.Data.SqlClient
Imports System.Windows
Imports DorleTra

Partial Public Class SyncSQLDB

    Public Enum ValidateDB_Options
        None = 0
    End Enum

    ''' <summary>
    ''' The parts of the connection string that CreateDBContext uses.
    ''' </summary>
    Private ReadOnly Property CurrentConnection As SqlConnectionStringBuilder
        Get
            Return New SqlConnectionStringBuilder(If(DBProviderConnectionString, ""))
        End Get
    End Property
    Public ReadOnly Property SQLDatabaseName As String
        Get
            Return CurrentConnection.InitialCatalog
        End Get
    End Property
    Public ReadOnly Property SQLServerName As String
        Get
            Return CurrentConnection.DataSource
        End Get
    End Property
    Public ReadOnly Property SQLFailoverPartner As String
        Get
            Return CurrentConnection.FailoverPartner
        End Get
    End Property
    ''' <summary>The SQL login and password in their stored form (Symmetric.TranslateTo with key 1 and 2), as /$ and /# take them.</summary>
    Public ReadOnly Property Register1 As String
        Get
            Return MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(CurrentConnection.UserID, 1)
        End Get
    End Property
    Public ReadOnly Property Register2 As String
        Get
            Return MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateTo(CurrentConnection.Password, 2)
        End Get
    End Property

    ''' <summary>
    ''' Points this program at the database that DBItem names (or, when DBItem is Nothing, keeps the
    ''' connection string already set) and checks that it opens and holds the version this code
    ''' writes. Register1 and Register2 are the SQL login and password in their stored form
    ''' (Symmetric.TranslateTo with key 1 and 2, as the worker's /$ and /# store them); an empty
    ''' Register2 selects Windows authentication. The error is returned, not thrown; Nothing means the database is
    ''' ready for CreateDBContext.
    ''' </summary>
    Public Function ValidateDB(ByVal Options As ValidateDB_Options, ByVal DBItem As DbMRUItem, ByVal ParentWindow As Window) As SPIException
        Dim Pop As Integer
        Try
            Pop = cSPI.SPI_RoutinePush(ModuleName & ".ValidateDB")
            If DBItem IsNot Nothing Then
                Dim csb As New SqlConnectionStringBuilder
                With csb
                    .ApplicationName = "EntityFramework"
                    .DataSource = DBItem.SQLInstanceName
                    .FailoverPartner = If(DBItem.SQLFailoverPartner, "")
                    .InitialCatalog = DBItem.DatabaseName
                    .MultipleActiveResultSets = True
                    If Len(DBItem.Register2) > 0 Then
                        .IntegratedSecurity = False
                        .UserID = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(DBItem.Register1, 1)
                        .Password = MELRADEXLicenseLib4.MELRADEXCrypto.Symmetric.TranslateFrom(DBItem.Register2, 2)
                    Else
                        .IntegratedSecurity = True
                    End If
                End With
                DBProviderConnectionString = csb.ConnectionString
                _EntityConnectionString = ""
            End If
            If Len(DBProviderConnectionString) = 0 Then Return New SPIException(cSPI, , , "No database has been chosen. ")

            Dim Version As Integer = ControlValueGet("DBVersion", 0)
            If Version <> m_CurrentDBVersion Then
                Return New SPIException(cSPI, , , $"The database ({SQLServerName}, {SQLDatabaseName}) has version {Version}; version {m_CurrentDBVersion} is required. ")
            End If
            If cSPI.cSPILog.LogIsActive Then cSPI.cSPILog.InsertMsg("Database validated: " & DisplayableConnectionString(DBProviderConnectionString))
            Return Nothing
        Catch ex As Exception
            Return New SPIException(cSPI, , , $"The database ({SQLServerName}, {SQLDatabaseName}) cannot be opened: {ex.Message}")
        Finally
            cSPI.SPI_RoutinePop(Pop)
        End Try
    End Function

End Class
