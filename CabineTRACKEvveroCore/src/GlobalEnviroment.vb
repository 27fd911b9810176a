Imports RenleTro.Logger
Imports Westwind.Utilities.Configuration

''' <summary>
''' Start-up services of the Windows service: the settings monitor and the system manager.
''' </summary>
Friend Module GlobalEnviroment

    Private mConfigWatcher As IO.FileSystemWatcher

    ''' <summary>
    ''' Reloads App.Configuration whenever its settings file is written.
    ''' </summary>
    Friend Sub StartConfigurationMonitor()
        Dim ConfigFile As String = CType(App.Configuration.Provider, ConfigurationFileConfigurationProvider(Of AppConfig)).ConfigurationFile
        mConfigWatcher = New IO.FileSystemWatcher(IO.Path.GetDirectoryName(ConfigFile), IO.Path.GetFileName(ConfigFile))
        AddHandler mConfigWatcher.Changed, Sub(sender, e)
                                               Try
                                                   App.Configuration.Read()
                                                   Log(LogLevel.Information, "Settings reloaded from {0}", e.FullPath)
                                               Catch ex As Exception
                                                   Log(LogLevel.Error, "Settings not reloaded: {0}", ex.Message)
                                               End Try
                                           End Sub
        mConfigWatcher.EnableRaisingEvents = True
    End Sub

    ''' <summary>
    ''' This service has no meter definitions to watch.
    ''' </summary>
    Friend Sub StartMeterDefnMonitor()
    End Sub

    ''' <summary>
    ''' This service keeps no data cache; the station manager loads its own list.
    ''' </summary>
    Friend Sub UpdateDataCache()
    End Sub

    Friend Function CreateSysMgr() As SystemManager
        Return New SystemManager()
    End Function

End Module
