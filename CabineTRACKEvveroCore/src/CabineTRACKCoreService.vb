' Authenticates client stations against the CabineTRACK database and logs them off, raising shared
' events so listeners learn when a station connects or disconnects. AuthenticateStation opens a
' new SqlConnection for each call and loads the station by its activation key. It checks that key
' against one derived by LicenseContext from the station's stored license key, then issues a token
' and saves it through ValidateStationAuth. StationLogOff later finds the station by that token
' and calls RefreshStationAuth. Both methods close their connection in a Finally block.
Imports System.Data.SqlClient
Imports System.Reflection
Imports RenleTro
Imports RenleTro.CabineTRACK.Evvero
Imports RenleTro.CabineTRACK.Evvero.Core
Imports Core

Partial Public Class CabineTRACKCoreService
    Implements ICoreService

    ''' <summary>
    ''' Passed unchanged as the third argument of every LicenseContext built in AuthenticateStation.
    ''' </summary>
    Private Const EncodedBlob As String = "AAACgAC7/1izxJmKc48Cc+NL8q2V8mnQZK1UcvnqqX4dMyfPQq240L2S2cvfJ4LHABpwpopeGPH/2peQ9EIR8Esymt16Lm2Wccm1f/WKiPEvcdHV7VwDrQh3T8jCspBvx7Y/qL/tXIYYqwS5o19xyC/mxZ0Wts/w8tA4aOTC+Uph0DXcAwMAAQAB"

    Public Shared Event ClientStatusUpdate As ClientStatusUpdatedDelegate
    Public Shared Event ClientTransactionReceived As ClientTransactionReceivedDelegate
    Public Shared Event ClientConnectionChanged As ClientConnectionChangeDelegate
    Public Shared Event DBConnectionStateChange As ServiceStateChangedDelegate
    Private Shared PrimaryStatus As ServiceStatus = MakeStatus(CTrackDbFact.TypeName, False, "")
    Private Shared SecondaryStatus As ServiceStatus = MakeStatus(CTrackDbLocl.TypeName, False, "")

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Keeps only the last four characters for logging, so "ABCD1234" becomes "****1234"; null,
    ''' empty or keys of four characters or fewer become "****", which hides short keys entirely.
    ''' </summary>
    Private Shared Function MaskKey(ByVal Value As String) As String
        If String.IsNullOrEmpty(Value) OrElse Value.Length <= 4 Then Return "****"
        Return New String("*"c, Value.Length - 4) & Value.Substring(Value.Length - 4)
    End Function

#Region "API methods"
    Public Function GetVersion() As String Implements ICoreService.GetVersion
        Return [Assembly].GetExecutingAssembly().GetName().Version.ToString()
    End Function

    Public Function AuthenticateStation(ByVal ActivationKey As String) As CoreAuthResponse Implements ICoreService.AuthenticateStation
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Dim exeSource As String = GetRemoteAddress()
        ' Starts as a failure, so success is reported only on the path that calls SetOK and then
        ' saves the station without error.
        Dim Response As CoreAuthResponse = MakeCoreAuthResponse(ErrorCode.ERR_AUTH_UNABLE_TO_AUTHENTICATE, TXT_UNABLE_TO_AUTHENTICATE)
        Dim Client As StationMaster
        Dim CliConn As SqlConnection = New SqlConnection(DatabasePaths.BuildCabineTrackConnection())
        Try
            If TryOpenConnection(CliConn, "") = True Then
                Client = LoadStationByCode(CliConn, ActivationKey)

                ' ErrCode is used as a Boolean here, so any nonzero code counts as a load failure;
                ' disabled stations get their own message and a level 9 log entry.
                If Client.ErrCode Then
                    If Client.ErrCode = ErrorCode.ERR_AUTH_STATION_DISABLED Then
                        Response.SetError(ErrorCode.ERR_AUTH_STATION_DISABLED, TXT_INACTIVE_DEVICE)
                        Logger.Write(9, LOG_DISABLED_DEVICE, New Object() {exeSource, MaskKey(ActivationKey)})
                    Else
                        Response.SetError(Client.ErrCode, Client.ErrMsg)
                    End If
                ElseIf String.IsNullOrWhiteSpace(Client.LicenseKey) Then
                    Response.SetError(ErrorCode.ERR_AUTH_NO_CLIENT, TXT_INACTIVE_DEVICE)
                Else
                    Dim clientauth As LicenseContext = New LicenseContext(Client.LicenseKey, "System", EncodedBlob)

                    ' The supplied key must equal the StationKey that LicenseContext computes from
                    ' the stored license key, the "System" argument and EncodedBlob.
                    If ActivationKey = clientauth.StationKey Then
                        Logger.Write(6, LOG_VALIDATE_LOCAL, New Object() {exeSource, MaskKey(ActivationKey), MaskKey(Client.LicenseKey)})

                        Response.SetOK()
                        ' A new GUID is issued on each successful match and stored on the station,
                        ' together with the time and remote address, which lets StationLogOff find
                        ' the station by this token.
                        Response.AuthToken = Guid.NewGuid().ToString()
                        Client.AuthTimestamp = Now()
                        Client.MachineID = exeSource
                        Client.AuthToken = Response.AuthToken
                        If Not ValidateStationAuth(CliConn, Client) Then

                            Response.SetError(ErrorCode.ERR_AUTH_UPDATE_CLIENT_FAILED, TXT_UNABLE_TO_UPDATE_CLIENT)

                        End If
                    Else
                        Logger.Write(8, LOG_UNABLE_TO_VALIDATE_LOCAL, New Object() {exeSource, MaskKey(ActivationKey), MaskKey(Client.LicenseKey)})
                        Response.SetError(ErrorCode.ERR_AUTH_UNABLE_TO_AUTHENTICATE, TXT_INVALID_ACTIVATION_KEY)
                    End If
                End If

                ' Raised only when the connection opened; the connected flag comes from the
                ' station's ErrCode and not from Response.
                RaiseEvent ClientConnectionChanged(Client, Not CBool(Client.ErrCode))

            Else
                Response.SetError(ErrorCode.ERR_DATABASE_UNABLE_TO_CONNECT, TXT_DATABASE_UNAVAILABLE)
            End If
        Finally
            If CliConn IsNot Nothing Then
                CliConn.Close()
            End If
        End Try
        ' The timing covers the whole call, including failures, and is logged with the masked key.
        sw.Stop()
        Logger.Write(3, LOG_AUTHSTATION, New Object() {exeSource, MaskKey(ActivationKey), sw.ElapsedMilliseconds})
        Return Response
    End Function

    Public Sub StationLogOff(ByVal AuthToken As String) Implements ICoreService.StationLogOff
        Dim exeSource As String = GetRemoteAddress()
        Dim Client As StationMaster = Nothing
        Dim CliConn As SqlConnection = New SqlConnection(DatabasePaths.BuildCabineTrackConnection())
        Try
            If TryOpenConnection(CliConn, "") = True Then

                Client = LoadStationByToken(CliConn, AuthToken)
                ' An unknown token or a station load error ends the call silently, and the Finally
                ' block still closes the connection.
                If Client Is Nothing Then : Exit Sub : End If
                If Client.ErrCode Then
                    Exit Sub
                End If
                If Not RefreshStationAuth(CliConn, Client) Then
                    Logger.Write(8, LOG_UNABLE_LOGOUT, New Object() {Client.ClientCode})

                End If
                ' The disconnect event is raised even when RefreshStationAuth fails; that failure
                ' is only logged.
                RaiseEvent ClientConnectionChanged(Client, False)
            End If
        Finally
            If CliConn IsNot Nothing Then
                CliConn.Close()
            End If
        End Try

    End Sub

#End Region

End Class
