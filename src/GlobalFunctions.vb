' Supplies shared helpers: the program-data folder that holds the config file, and the two SQL
' Server connection strings built from App.Configuration. Both connection-string functions pass
' their group of five settings to GenerateConnectionString. Their results therefore reflect
' whatever App's shared constructor loaded: file values, or the constants when a debugger is
' attached. The first access to App.Configuration runs that constructor, so the first
' connection-string call can trigger the config load.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports RenleTro.RFID
Friend Module GlobalFunctions
    ''' <summary>
    ''' The path is built on the first call and kept in the Static local. Every later call returns
    ''' the cached string: CommonApplicationData, then the company name, then the product name.
    ''' </summary>
    Friend Function CabineTrackProgramDataFolder() As String
        Static m_CabineTrackProgramDataFolder As String = Nothing
        If (m_CabineTrackProgramDataFolder Is Nothing) Then
            m_CabineTrackProgramDataFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            ' Trim with the invalid-path-character array strips those characters only from the
            ' ends of the name, not the middle. For example, "|Name|" becomes "Name".
            m_CabineTrackProgramDataFolder = Path.Combine(m_CabineTrackProgramDataFolder, My.Application.Info.CompanyName.Trim(Path.GetInvalidPathChars()))
            ' adjust folder path for directory app version
            m_CabineTrackProgramDataFolder = Path.Combine(m_CabineTrackProgramDataFolder, My.Application.Info.ProductName.Trim(Path.GetInvalidPathChars()))
        End If
        Return m_CabineTrackProgramDataFolder
    End Function
    '
    ' Global containers for SQL CabineRack database connection string builder.
    '
    '   get & central-ize method for building window-specific SQL Connection strings
    '
    Friend Function CabineTrackConnectionString() As String
        ' Settings are read from App.Configuration on every call, so the result follows whatever
        ' is currently loaded.
        'build the connection string
        Return GenerateConnectionString(DataSource:=Core.App.Configuration.SQLCabineTrackDataSource,
                                        InitialCatalog:=Core.App.Configuration.SQLCabineTrackInitialCatalog,
                                        IntegratedSecurity:=Core.App.Configuration.SQLCabineTrackIntegratedSecurity,
                                        User:=Core.App.Configuration.SQLCabineTrackUser,
                                        Password:=Core.App.Configuration.SQLCabineTrackPassword)

    End Function

    ''' <summary>
    ''' Works like CabineTrackConnectionString but with the customer settings. With the debug
    ''' defaults both groups hold equal values, so the two functions return the same string.
    ''' </summary>
    Friend Function CustomerConnectionString() As String
        'build the connection string
        Return GenerateConnectionString(DataSource:=Core.App.Configuration.SQLCustomerDataSource,
                                        InitialCatalog:=Core.App.Configuration.SQLCustomerInitialCatalog,
                                        IntegratedSecurity:=Core.App.Configuration.SQLCustomerIntegratedSecurity,
                                        User:=Core.App.Configuration.SQLCustomerUser,
                                        Password:=Core.App.Configuration.SQLCustomerPassword)

    End Function

    ''' <summary>
    ''' Sends the product name as the application name. With integrated security the User and
    ''' Password arguments are ignored; otherwise they are set as SQL login credentials exactly as
    ''' given, even when empty.
    ''' </summary>
    Private Function GenerateConnectionString(DataSource As String, InitialCatalog As String, IntegratedSecurity As Boolean, User As String, Password As String) As String
        Dim parameter_SQLServer_SqlConnectionStringBuilder As New SqlConnectionStringBuilder

        parameter_SQLServer_SqlConnectionStringBuilder.ApplicationName = My.Application.Info.ProductName
        ' The value is in seconds, so an unreachable server fails after about 5 seconds rather
        ' than the builder's default of 15.
        parameter_SQLServer_SqlConnectionStringBuilder.ConnectTimeout = 5
        parameter_SQLServer_SqlConnectionStringBuilder.DataSource = DataSource
        parameter_SQLServer_SqlConnectionStringBuilder.InitialCatalog = InitialCatalog

        If IntegratedSecurity Then
            parameter_SQLServer_SqlConnectionStringBuilder.IntegratedSecurity = True
        Else
            parameter_SQLServer_SqlConnectionStringBuilder.IntegratedSecurity = False
            parameter_SQLServer_SqlConnectionStringBuilder.UserID = User
            parameter_SQLServer_SqlConnectionStringBuilder.Password = Password
        End If
        'get and return the actual connection string
        Return parameter_SQLServer_SqlConnectionStringBuilder.ConnectionString
    End Function

End Module
