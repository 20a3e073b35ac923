' Holds the program's settings as properties that the Westwind configuration library loads from
' and saves to a file. The constructor calls SetDefaults, which fills the properties from the
' private constants only when a debugger is attached. Otherwise the properties keep their type
' defaults (False, 0, Nothing) until Initialize reads the file. OnCreateDefaultProvider, which the
' library calls when Initialize gets no provider, points it at a file in the shared program-data
' folder and marks the two database passwords for encryption. App's shared constructor creates and
' initializes the one shared instance, and skips Initialize under a debugger, so debug runs use
' exactly these constants.
Option Strict On
Imports System.IO
Imports Westwind.Utilities.Configuration


Public Class AppConfig
    Inherits Westwind.Utilities.Configuration.AppConfiguration

    Friend Const SQLPROG_AppName As String = "CabineTRACK.Syritec.Core"
    'operating environment
    '------------------------------ DESIGN-MODE DEFAULT VALUES ----------------------------------------'
    Private Const CABINETCONFIG_VerboseLoggingEnabled_DEFAULT As Boolean = False

    'General values
    Private Const PORTALOBSERVATIONSPURGEDAYS_DEFAULT As Integer = 180
    Private Const OBSERVATIONLOGPURGEDAYS_DEFAULT As Integer = 180

    'SQL Default Values
    Private Const SQLCABINETRACK_DATASOURCE_DEFAULT As String = "sqlhost.example\SQLEXPRESS2019"
    ''' <summary>
    ''' The main database and the customer database below default to the same server and catalog, so
    ''' in debug runs both connection strings in GlobalFunctions come out identical.
    ''' </summary>
    Private Const SQLCABINETRACK_INITIALCATALOG_DEFAULT As String = "CabineTrack_Syritec"
    ''' <summary>
    ''' When True, GenerateConnectionString leaves out user and password, so the empty user and
    ''' password defaults only matter if this is switched off.
    ''' </summary>
    Private Const SQLCABINETRACK_Integratedsecurity_DEFAULT As Boolean = True
    Private Const SQLCABINETRACK_USER_DEFAULT As String = ""
    Private Const SQLCABINETRACK_PASSWORD_DEFAULT As String = ""

    'SQL Default Values
    Private Const SQLCUSTOMER_DATASOURCE_DEFAULT As String = "sqlhost.example\SQLEXPRESS2019"
    Private Const SQLCUSTOMER_INITIALCATALOG_DEFAULT As String = "CabineTrack_Syritec"
    Private Const SQLCUSTOMER_Integratedsecurity_DEFAULT As Boolean = True
    Private Const SQLCUSTOMER_USER_DEFAULT As String = ""
    Private Const SQLCUSTOMER_PASSWORD_DEFAULT As String = ""

    'rfid specific values
    Private Const ABAP_APP_SERVER_DEFAULT As String = "NCO_TESTS"
    Private Const ABAP_MESSAGE_SERVER_DEFAULT As String = "NCO_LB_TESTS"

    'sap specific values
    Private Const RFC_FunctionName_DEFAULT As String = "Z_RFID_TAG_LOGGING"
    Private Const RFC_Destination_DEFAULT As String = "WCI"
    Private Const RFC_AppServerHost_DEFAULT As String = "172.20.1.246"
    Private Const RFC_Server_DEFAULT As String = "172.20.1.246"
    Private Const RFC_UserId_DEFAULT As String = "ZRFIDUSER"
    Private Const RFC_Password_DEFAULT As String = "<RFC_PASSWORD>"

    'Environment settings - these are process specific settings
    Public Property VerboseLoggingEnabled As Boolean

    'Database settings unique to server/process being run
    Public Property PortalObservationsPurgeDays As Integer
    ''' <summary>
    ''' Outside a debugger these hold 0 until Initialize reads the file, because SetDefaults returns
    ''' before assigning them.
    ''' </summary>
    Public Property ObservationLogPurgeDays As Integer
    Public Property SQLCabineTrackDataSource As String
    Public Property SQLCabineTrackInitialCatalog As String
    ''' <summary>
    ''' When True, the matching user and password properties are not written into the connection
    ''' string.
    ''' </summary>
    Public Property SQLCabineTrackIntegratedSecurity As Boolean
    Public Property SQLCabineTrackUser As String
    ''' <summary>
    ''' Listed in PropertiesToEncrypt, so the provider stores it encrypted in the config file.
    ''' </summary>
    Public Property SQLCabineTrackPassword As String

    Public Property SQLCustomerDataSource As String
    Public Property SQLCustomerInitialCatalog As String
    Public Property SQLCustomerIntegratedSecurity As Boolean
    Public Property SQLCustomerUser As String
    ''' <summary>
    ''' Also listed in PropertiesToEncrypt and stored encrypted like the main database password.
    ''' </summary>
    Public Property SQLCustomerPassword As String

    Public Property ABAP_APP_SERVER As String
    Public Property ABAP_MESSAGE_SERVER As String

    Public Property RFC_FunctionName As String
    Public Property RFC_Destination As String
    Public Property RFC_AppServerHost As String
    Public Property RFC_Server As String
    Public Property RFC_UserId As String
    Public Property RFC_Password As String

    ''' <summary>
    ''' Called only from the constructor. Because App skips Initialize when a debugger is attached,
    ''' these assignments are then the live settings. In normal runs the early exit leaves the file
    ''' as the only source of values.
    ''' </summary>
    Public Sub SetDefaults()
        If (Not Debugger.IsAttached) Then Exit Sub                      ' get defaults only when Visual Studio .net debugger is attached (E.g. developement Only)
        PortalObservationsPurgeDays = PORTALOBSERVATIONSPURGEDAYS_DEFAULT
        ObservationLogPurgeDays = OBSERVATIONLOGPURGEDAYS_DEFAULT

        SQLCabineTrackDataSource = SQLCABINETRACK_DATASOURCE_DEFAULT
        SQLCabineTrackInitialCatalog = SQLCABINETRACK_INITIALCATALOG_DEFAULT
        SQLCabineTrackIntegratedSecurity = SQLCABINETRACK_Integratedsecurity_DEFAULT
        SQLCabineTrackUser = SQLCABINETRACK_USER_DEFAULT
        SQLCabineTrackPassword = SQLCABINETRACK_PASSWORD_DEFAULT

        SQLCustomerDataSource = SQLCUSTOMER_DATASOURCE_DEFAULT
        SQLCustomerInitialCatalog = SQLCUSTOMER_INITIALCATALOG_DEFAULT
        SQLCustomerIntegratedSecurity = SQLCUSTOMER_Integratedsecurity_DEFAULT
        SQLCustomerUser = SQLCUSTOMER_USER_DEFAULT
        SQLCustomerPassword = SQLCUSTOMER_PASSWORD_DEFAULT

        VerboseLoggingEnabled = CABINETCONFIG_VerboseLoggingEnabled_DEFAULT

        ABAP_APP_SERVER = ABAP_APP_SERVER_DEFAULT
        ABAP_MESSAGE_SERVER = ABAP_MESSAGE_SERVER_DEFAULT

        RFC_FunctionName = RFC_FunctionName_DEFAULT
        RFC_Destination = RFC_Destination_DEFAULT
        RFC_AppServerHost = RFC_AppServerHost_DEFAULT
        RFC_Server = RFC_Server_DEFAULT
        RFC_UserId = RFC_UserId_DEFAULT
        RFC_Password = RFC_Password_DEFAULT
    End Sub


    ''' <summary>
    ''' Every new instance, including the fresh one App creates after moving an unreadable file
    ''' aside, runs SetDefaults first.
    ''' </summary>
    Sub New()
        SetDefaults()
    End Sub

    ''' <summary>
    ''' Builds the file-based provider used by Initialize. The section name comes from the library,
    ''' and the file name is fixed inside the program-data folder.
    ''' </summary>
    Protected Overrides Function OnCreateDefaultProvider(sectionName As String, configData As Object) As IConfigurationProvider

        ' Make sure we create a new file
        If (Not Directory.Exists(CabineTrackProgramDataFolder())) Then Directory.CreateDirectory(CabineTrackProgramDataFolder())

        Dim Provider As New ConfigurationFileConfigurationProvider(Of AppConfig)()
        Provider.ConfigurationSection = sectionName

        ' App reads this same path back through the provider when it renames a file that failed to
        ' load.
        Provider.ConfigurationFile = Path.Combine(CabineTrackProgramDataFolder(), "CabineTrack.config")
        Provider.EncryptionKey = "TunedCoreBelgiumEvil"
        ' Entries are property names, so this list must be kept in step if either password
        ' property is renamed.
        Provider.PropertiesToEncrypt = "SQLCabineTrackPassword,SQLCustomerPassword"
        Return Provider
    End Function
End Class
