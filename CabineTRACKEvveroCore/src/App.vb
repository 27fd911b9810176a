' Loads the shared application configuration once, when App is first used. If loading throws, the
' unreadable file is renamed aside, a fresh default configuration replaces it, and the failure is
' logged.
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.Utilities
Imports Westwind.Utilities
Imports Westwind.Utilities.Configuration

Public Class App


    Public Shared Configuration As New AppConfig()


    Shared Sub New()

        Try
            Configuration.Initialize()
        Catch ex As Exception
            'Replace the configuration corrupted file
            Dim ConfigFile As String = CType(Configuration.Provider, ConfigurationFileConfigurationProvider(Of AppConfig)).ConfigurationFile
            Dim ConfigFolder As String = IO.Path.GetDirectoryName(ConfigFile)

            ' The second-precision timestamp in the name keeps repeated failures from overwriting
            ' earlier broken copies.
            Dim brokenFile As String = IO.Path.Combine(ConfigFolder, String.Format("{0}.broken.{1}.config", "configuration", Date.Now.ToString("yyyy-MM-dd_HH-mm-ss")))
            IO.File.Move(ConfigFile, brokenFile)

            ' A new instance starts from the constructor's defaults rather than any values left by
            ' the failed load.
            Configuration = New AppConfig()
            Configuration.Initialize()

            Logger.Log(LogLevel.Error, "Something went wrong with the App Configuration. Restoring a default copy.", ex)
        End Try

    End Sub

End Class
