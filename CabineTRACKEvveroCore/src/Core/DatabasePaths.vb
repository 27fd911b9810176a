Imports CabineTRACK.Evvero.Core
Imports RenleTro.CabineTRACK.Evvero
Imports Westwind.Utilities

Namespace Global.Core
''' <summary>
''' This class holds common utilities or tasks that are
''' commonly performed in the application
''' 
''' Contains generic routines
''' </summary>
Friend Module DatabasePaths


    ''' <summary>
    ''' Returns the AppData folder of this product under the company name.
    ''' </summary>
    ''' <returns></returns>
    Friend Function GetDataFolder() As String
        ' This Static value is computed on the first call and then kept for the life of the
        ' process.
        Static AppDataPath As String = Nothing

        If AppDataPath Is Nothing Then
            'read from app data path to create a common app data folder
            AppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)

            ' Trim strips invalid path characters only from the ends of the names, not from inside
            ' them. The result has the form ApplicationData\CompanyName\ProductName.
            AppDataPath = IO.Path.Combine(AppDataPath, My.Application.Info.CompanyName.Trim(IO.Path.GetInvalidPathChars()))
            AppDataPath = IO.Path.Combine(AppDataPath, My.Application.Info.ProductName.Trim(IO.Path.GetInvalidPathChars()))
        End If
        Return AppDataPath
    End Function


    ''' <summary>
    ''' Reads App.Configuration on every call, so a configuration restored after a failed load is
    ''' used. The first call runs App's shared constructor.
    ''' </summary>
    Friend Function BuildCabineTrackConnection() As String
        Return SqlBuildConnectionString(CabineTRACK.Evvero.Core.App.Configuration.SQLCabineTRACKDataSource, _
                                        CabineTRACK.Evvero.Core.App.Configuration.SQLCabineTRACKInitialCatalog, _
                                        CabineTRACK.Evvero.Core.App.Configuration.SQLCabineTRACKIntegratedSecurity, _
                                        CabineTRACK.Evvero.Core.App.Configuration.SQLCabineTRACKUser, _
                                        CabineTRACK.Evvero.Core.App.Configuration.SQLCabineTRACKPassword _
                                        )
    End Function

    Friend Function BuildEvveroConnection() As String
        Return SqlBuildConnectionString(CabineTRACK.Evvero.Core.App.Configuration.SQLEvveroDataSource, _
                                        CabineTRACK.Evvero.Core.App.Configuration.SQLEvveroInitialCatalog, _
                                        CabineTRACK.Evvero.Core.App.Configuration.SQLEvveroIntegratedSecurity, _
                                        CabineTRACK.Evvero.Core.App.Configuration.SQLEvveroUser, _
                                        CabineTRACK.Evvero.Core.App.Configuration.SQLEvveroPassword _
                                        )
    End Function

    Private Function SqlBuildConnectionString(dataSourceLocalMachineOrIp As String,
                                              initialCatalogWarehouseName As String,
                                              integratedSecurityActiveDirectory As Boolean,
                                              sqlAuthenticationUser As String,
                                              sqlAuthenticationPassword As String
                                              ) As String
        'SQL Connection Handling
        'http://msdn.microsoft.com/en-us/library/ms254500(v=vs.110).aspx


        Dim sqlCs As New SqlClient.SqlConnectionStringBuilder()

        'Application Name should be tracked when connection to SQL
        sqlCs.ApplicationName = My.Application.Info.ProductName

        sqlCs.DataSource = dataSourceLocalMachineOrIp
        sqlCs.InitialCatalog = initialCatalogWarehouseName
        sqlCs.IntegratedSecurity = integratedSecurityActiveDirectory
        ' When integrated security is on, User ID and Password are never set, so they stay out of
        ' the string. For example, catalog Evvero_RFID with integrated security True gives
        ' Initial Catalog=Evvero_RFID;Integrated Security=True and no login keys.
        If integratedSecurityActiveDirectory Then
            'Do Nothing
        Else
            sqlCs.UserID = sqlAuthenticationUser
            sqlCs.Password = sqlAuthenticationPassword
        End If

        'connectionString
        'http://msdn.microsoft.com/en-us/library/system.data.sqlclient.sqlconnection.connectionstring(v=vs.110).aspx


        Return sqlCs.ConnectionString
    End Function


End Module
End Namespace
