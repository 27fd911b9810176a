Imports System.IO
Imports RenleTro.CabineTRACK.Evvero.Core

Public Class ServiceStartTests

    ''' <summary>
    ''' Through SvcMain under mono-service: a settings file that can't be read is moved aside and
    ''' a default one written, both hosts answer, and SIGTERM ends the process within 30 s.
    ''' </summary>
    <Fact>
    Public Sub BrokenSettings_AreReplaced_AndTheServiceStopsOnSigterm()
        Using Host As New ServiceHost()
            File.WriteAllText(Host.ConfigFile, "<configuration><AppConfig>")
            Host.StartService()
            Dim Folder As String = Path.GetDirectoryName(Host.ConfigFile)
            Assert.Single(Directory.GetFiles(Folder, "configuration.broken.*.config"))
            Assert.Contains("SQLCabineTRACKInitialCatalog"" value=""Evvero_RFID""", File.ReadAllText(Host.ConfigFile))
            Assert.NotEmpty(Host.Admin(New AdminEvents()).GetVersion())
            Assert.True(Host.StopService() < TimeSpan.FromSeconds(30))
            Assert.Contains("Stopping Service.", Host.Log())
        End Using
    End Sub

End Class
