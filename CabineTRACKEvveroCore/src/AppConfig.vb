Imports Westwind.Utilities
Imports Westwind.Utilities.Configuration
Imports Core

''' <summary>
''' Settings are loaded and saved through the Westwind AppConfiguration base class. The provider
''' built below decides where the file is stored.
''' </summary>
Public Class AppConfig
    Inherits AppConfiguration

    Friend Const CoreNamespace As String = "CabineTRACK.Evvero.Core"


    Private Const DEFAULT_VERBOSE_LOGGING_ENABLED As Boolean = False

    Private Const DEFAULT_PORTAL_OBSERVATIONS_PURGE_DAYS As Integer = 180

    Private Const DEFAULT_OBSERVATION_LOG_PURGE_DAYS As Integer = 180


    Private Const DEFAULT_LD_SQL_RFID_DATA_SOURCE As String = ".\RFID"

    Private Const DEFAULT_LD_SQL_RFID_DATABASE_NAME As String = "Evvero_RFID"

    Private Const DEFAULT_LD_SQL_RFID_INTEGRATED_SECURITY As Boolean = True

    Private Const DEFAULT_LD_SQL_RFID_USER As String = ""

    Private Const DEFAULT_LD_SQL_RFID_PASSWORD As String = ""


    Private Const DEFAULT_HOSTING_RFID_DATA_SOURCE As String = ".\RFID"

    Private Const DEFAULT_HOSTING_RFID_DATABASE_NAME As String = "Evvero_RFID"

    Private Const DEFAULT_HOSTING_RFID_INTEGRATED_SECURITY As Boolean = True

    Private Const DEFAULT_HOSTING_RFID_USER As String = ""

    Private Const DEFAULT_HOSTING_RFID_PASSWORD As String = ""


    Private Const DEFAULT_HOSTING_RFID_LINKED_SERVER_NAME As String = "[rfid_main].[oe].[dbo]"


    Public Property VerboseLoggingEnabled As Boolean

    Public Property PortalObservationsPurgeDays As Integer

    Public Property ObservationLogPurgeDays As Integer


    Public Property SQLCabineTRACKDataSource As String

    Public Property SQLCabineTRACKInitialCatalog As String

    Public Property SQLCabineTRACKIntegratedSecurity As Boolean

    Public Property SQLCabineTRACKUser As String

    Public Property SQLCabineTRACKPassword As String


    Public Property SQLEvveroDataSource As String

    Public Property SQLEvveroInitialCatalog As String

    Public Property SQLEvveroIntegratedSecurity As Boolean

    Public Property SQLEvveroUser As String

    Public Property SQLEvveroPassword As String

    Public Property SQLEvveroLinkedServer As String


    ' Schema prefixes of the procedures the core service calls.
    Public Property StoredProcedurePrefix As String

    Public Property StoredProcedureSchema As String

    Public Property SchemaPrefix As String

    Public Property ProcedurePrefix As String

    Public Property SqlClientLib As String

    Public Property ReceiveComponentsStoredProcedureName As String


    Public Sub New()
        SetDefaults()
    End Sub

    ''' <summary>
    ''' The connection string of the CabineTRACK store, as the core service opens it.
    ''' </summary>
    Public Function MessageStoreCS() As String
        Return DatabasePaths.BuildCabineTrackConnection()
    End Function

    ''' <summary>
    ''' The connection string of the Evvero store.
    ''' </summary>
    Public Function NotifyStoreCS() As String
        Return DatabasePaths.BuildEvveroConnection()
    End Function


    ''' <summary>
    ''' Overwrites every setting with the constants above. Logins and passwords are cleared to
    ''' empty, whatever was loaded before.
    ''' </summary>
    Public Sub SetDefaults()
        VerboseLoggingEnabled = DEFAULT_VERBOSE_LOGGING_ENABLED

        PortalObservationsPurgeDays = DEFAULT_PORTAL_OBSERVATIONS_PURGE_DAYS
        ObservationLogPurgeDays = DEFAULT_OBSERVATION_LOG_PURGE_DAYS


        SQLCabineTRACKDataSource = DEFAULT_LD_SQL_RFID_DATA_SOURCE
        SQLCabineTRACKInitialCatalog = DEFAULT_LD_SQL_RFID_DATABASE_NAME
        SQLCabineTRACKIntegratedSecurity = DEFAULT_LD_SQL_RFID_INTEGRATED_SECURITY
        SQLCabineTRACKUser = ""
        SQLCabineTRACKPassword = ""

        SQLEvveroDataSource = DEFAULT_HOSTING_RFID_DATA_SOURCE
        SQLEvveroInitialCatalog = DEFAULT_HOSTING_RFID_DATABASE_NAME
        SQLEvveroIntegratedSecurity = DEFAULT_HOSTING_RFID_INTEGRATED_SECURITY
        SQLEvveroUser = ""
        SQLEvveroPassword = ""
        SQLEvveroLinkedServer = DEFAULT_HOSTING_RFID_LINKED_SERVER_NAME

        StoredProcedurePrefix = "dbo."
        StoredProcedureSchema = "dbo."
        SchemaPrefix = "dbo."
        ProcedurePrefix = "dbo."
        SqlClientLib = "dbo"
        ReceiveComponentsStoredProcedureName = "dbo.ReceiveComponents"
    End Sub

    ''' <summary>
    ''' App casts Provider to ConfigurationFileConfigurationProvider(Of AppConfig) when recovering
    ''' from a bad file. Returning a different provider type here makes that cast throw.
    ''' </summary>
    Protected Overrides Function OnCreateDefaultProvider(sectionName As String, configData As Object) As IConfigurationProvider
        'If the following directory does not exist create it
        ' The folder must exist before the provider can write AppConfig.config into it.
        ' CreateDirectory also creates a missing company-level parent folder.
        If Not IO.Directory.Exists(DatabasePaths.GetDataFolder()) Then
            IO.Directory.CreateDirectory(DatabasePaths.GetDataFolder())
        End If

        Dim config As New CheckedFileProvider()

        config.ConfigurationSection = sectionName
        ' The settings file lives in the per-user folder from GetDataFolder. App moves this exact
        ' path aside when the file cannot be read.
        config.ConfigurationFile = IO.Path.Combine(DatabasePaths.GetDataFolder(), "AppConfig.config")

        config.PropertiesToEncrypt = "" ' comma delimited list of Application properties that are encrypted: none

        config.EncryptionKey = "ENCRYPTION_KEY_PLACEHOLDER"

        Return config

    End Function

    ''' <summary>
    ''' The file provider rewrites a file it cannot read with the defaults. This one lets the
    ''' XML error through instead, so App can move the broken file aside first.
    ''' </summary>
    Private Class CheckedFileProvider
        Inherits ConfigurationFileConfigurationProvider(Of AppConfig)

        Public Overrides Function Read(config As AppConfiguration) As Boolean
            If IO.File.Exists(ConfigurationFile) Then Call New Xml.XmlDocument().Load(ConfigurationFile)
            Return MyBase.Read(config)
        End Function
    End Class

End Class
