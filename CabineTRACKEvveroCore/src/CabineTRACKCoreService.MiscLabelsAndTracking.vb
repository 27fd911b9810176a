' Serves two service calls for miscellaneous labels, each over its own SQL connection: one reports
' the label count for a work order and product number, the other records a label and its
' observation inside one transaction. Both first resolve the calling station from its auth token
' and stop with that station's error if it carries one. Otherwise they announce the station
' through the shared ClientTransactionReceived event. Each response starts as ErrorCode.Unknown
' and only becomes OK at the end of a fully successful path. Two private helpers run tracking
' stored procedures on a caller's shared SqlCommand, the second serving as a fallback when the
' first returns no value.
Imports RenleTro.CabineTRACK.Evvero.Core
Imports RenleTro.CabineTRACK.Evvero
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports RenleTro.Logger
Imports Westwind.Utilities

Partial Public Class CabineTRACKCoreService
  Implements RenleTro.CabineTRACK.Evvero.Core.ICoreService

  ''' <summary>
  ''' Holds a delegate that raises the shared event; callers copy it to a local before the null
  ''' check so the check and the call see the same delegate.
  ''' </summary>
  Private Shared _transactionReceivedHandler As ClientTransactionReceivedDelegate = Sub(Stn, Tx) RaiseEvent ClientTransactionReceived(Stn, Tx)

  Public Function GetMiscLabelCount(ByVal Authtoken As String, ByVal WorkOrder As String, ByVal ProdNbr As Integer) As MiscLabelCountResponse Implements ICoreService.GetMiscLabelCount
    Dim sw As Stopwatch = Stopwatch.StartNew()
    Dim remoteAddress As String = GetRemoteAddress()

    Dim resp As New MiscLabelCountResponse(ErrorCode.Unknown, "")
    Dim stn As StationMaster = Nothing

    Using conn As New SqlConnection(Global.Core.DatabasePaths.BuildCabineTrackConnection())

      If TryOpenConnection(conn, "") Then

        'Normal processing here
        stn = LoadStationByToken(conn, Authtoken)
        ' With no station for the token, the response goes back still at ErrorCode.Unknown.
        If stn Is Nothing Then Return resp
        If CoreMessage.IsError(stn) Then SetResponse(resp, stn.ErrCode, stn.ErrMsg) : Return resp

        Dim handler As ClientTransactionReceivedDelegate = _transactionReceivedHandler
        If handler IsNot Nothing Then handler.Invoke(stn, "")
        ' ProdNbr reaches the loader as a string, so 42 becomes "42"; a failed load is reported as
        ' FailedInsert.
        If Not LoadMiscLabelCount(conn, WorkOrder, CStr(ProdNbr), resp) Then
          SetResponse(resp, ErrorCode.FailedInsert, "")
          Return resp
        End If

        ' A load that succeeds but leaves the count unset is still reported as an error.
        If resp.MiscLabelCount Is Nothing Then
          SetResponse(resp, ErrorCode.NullReference, "")
          Return resp
        End If

        resp.SetOK()

      End If
    End Using


    Return resp
  End Function

  Public Function LogMiscLabel(ByVal Authtoken As String, ByVal LabelType As String, ByVal MiscLabel As MiscLabelRecord) As CoreResponse Implements ICoreService.LogMiscLabel
    Dim sw As Stopwatch = Stopwatch.StartNew()
    Dim remoteAddress As String = GetRemoteAddress()

    Dim resp As New CoreResponse(ErrorCode.Unknown, "")
    Dim stn As StationMaster = Nothing
    Dim Success As Boolean = False

    'This is moved from the client side... 
    Using conn As New SqlConnection(Global.Core.DatabasePaths.BuildCabineTrackConnection())
      Try
        If TryOpenConnection(conn, "") Then

          Dim cmd As SqlCommand = conn.CreateCommand
          stn = LoadStationByToken(conn, Authtoken)
          ' The transaction opens before the station check, so every path below either commits or
          ' rolls it back; with no station, Success stays False, the work is rolled back and the
          ' response stays Unknown.
          Dim trans As SqlTransaction = conn.BeginTransaction("")
          If stn IsNot Nothing Then
            If CoreMessage.IsError(stn) Then
              SetResponse(resp, stn.ErrCode, stn.ErrMsg)
            Else
              Dim handler As ClientTransactionReceivedDelegate = _transactionReceivedHandler
              If handler IsNot Nothing Then handler.Invoke(stn, "")

              ' The insert and the later observation write both run in trans, so they commit or
              ' roll back together.
              cmd.Transaction = trans
              If InsertMiscLabelRecord(cmd, MiscLabel.RFIDEPC, MiscLabel) Then
                Success = True
              Else
                SetResponse(resp, ErrorCode.SetOverallFailure, "")
              End If
            End If
          End If

          If Success Then
            Dim MP128 As EvveroP128 = AssembleMP128(EvveroP128.FilterValues.SetAll,
                                                    MiscLabel.PartsItemType,
                                                    MiscLabel.PartsID,
                                                    MiscLabel.WorkOrder,
                                                    MiscLabel.PackageNumber,
                                                    MiscLabel.Quantity,
                                                    MiscLabel.ItemNumber,
                                                    MiscLabel.Identifier)

            Dim Obs As Observation = New Observation(1, MP128, 1, Observation.ObservationType.MiscLabelAdd)
            ' An empty LabelType turns the observation into a removal; any other value keeps it an
            ' addition.
            If LabelType = "" Then
              Obs.ObsType = Observation.ObservationType.MiscLabelRemove
            End If

            Obs.StationName = stn.Name
            ' The write's result replaces Success, so a failed observation write also rolls back
            ' the label insert.
            Success = WriteObservation(cmd, Obs, resp.ErrMsg)
          End If

          If Success Then
            Try
              trans.Commit()
              resp.SetOK()
            Catch ex As Exception
              LogThis(LogLevel.Exception, "", ex)
              ' If Commit throws, the response is never set to OK and a rollback is attempted; a
              ' failed rollback is only logged.
              Try
                Success = False
                trans.Rollback()
              Catch ex2 As Exception
                LogThis(LogLevel.Exception, "", ex2)
              End Try
            End Try
          Else
            Try
              trans.Rollback()
            Catch ex As Exception
              LogThis(LogLevel.Exception, "", ex)
            End Try
          End If
          ' Exit Try skips the UnknownServerException below, so that code is set only when the
          ' connection failed to open.
          Exit Try
        End If


        SetResponse(resp, ErrorCode.UnknownServerException, "")
      Catch ex As Exception
        LogThis(LogLevel.Exception, "", ex)
      End Try
    End Using

    sw.Stop()
    ' ElapsedTicks counts Stopwatch timer ticks, whose length depends on Stopwatch.Frequency, not
    ' milliseconds.
    LogThis(LogLevel.Debug, "", Now.ToString(), "***", remoteAddress, sw.ElapsedTicks.ToString())
    resp.CurrentTime = Now

    Return resp
  End Function

  Private Function TrySaveObservation(ByVal cmd As SqlCommand, ByVal Obs As Observation) As Boolean
    Dim Ret As Boolean = False
    Try
      ' Clearing parameters lets the shared command be reused after whatever statement ran on it
      ' before.
      cmd.Parameters.Clear()


      cmd.CommandText = "cabinetrack.MakeTrackingCategory1"
      cmd.CommandType = CommandType.StoredProcedure
      cmd.Parameters.AddWithValue("@UserID", Obs.FoundUser)
      Dim OurUser As SqlParameter = cmd.Parameters.AddWithValue("@OurUser", Obs.OurUser)

      Dim RetVal As Object = cmd.ExecuteScalar
      ' The shared command goes back to text for the statements that follow.
      cmd.CommandType = CommandType.Text
      ' A null scalar (no row) falls back to TryInsertObservation with Code1 False; any other
      ' value goes through CBool, e.g. 1 becomes True, and on to InsertObservation, while a DBNull
      ' makes CBool throw into the catch below.
      If RetVal Is Nothing Then
        Obs.Code1 = False
        Ret = TryInsertObservation(cmd, Obs)
      Else
        Obs.Code1 = CBool(RetVal)
        Ret = InsertObservation(cmd, Obs)
      End If

    Catch ex As Exception
      LogThis(LogLevel.Exception, "", Obs, ex)
      Ret = False
    End Try
    Return Ret
  End Function

  Private Function TryInsertObservation(ByVal cmd As SqlCommand, ByVal Obs As Observation) As Boolean
    Dim Ret As Boolean = False
    Try
      cmd.Parameters.Clear()


      cmd.CommandText = "cabinetrack.MakeTrackingCategory2"
      cmd.CommandType = CommandType.StoredProcedure
      ' The timestamp comes from the server's local clock at call time.
      cmd.Parameters.AddWithValue("@Time", Now)
      cmd.Parameters.AddWithValue("@UserID", Obs.FoundUser)
      cmd.Parameters.AddWithValue("@OurUser", Obs.OurUser)

      cmd.Parameters.AddWithValue("@TID", Obs.SerializedTID)
      cmd.Parameters.AddWithValue("@Code1", False)

      ' Success means exactly one affected row; zero or several count as failure.
      Ret = cmd.ExecuteNonQuery = 1
      cmd.CommandType = CommandType.Text
    Catch ex As Exception
      Ret = False
      LogThis(LogLevel.Exception, "", Obs, ex)
    End Try
    Return Ret
  End Function

End Class
