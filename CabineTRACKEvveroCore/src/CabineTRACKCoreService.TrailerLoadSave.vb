Imports System.Data.SqlClient
Imports RenleTro.CabineTRACK.Evvero.Core
Imports RenleTro.Logger

Partial Public Class CabineTRACKCoreService
  Implements ICoreService

#Region "Private Methods"

  ''' <summary>
  ''' Saves a trailer header and its item lines in one command and returns True only when the
  ''' affected row count equals one row for the header plus one per item. Exceptions never
  ''' propagate; they are logged and give False.
  ''' </summary>
  Private Function SaveTrailerLoad(ByVal cn As SqlConnection, _
                                   ByVal mst As RenleTro.CabineTRACK.Evvero.TrailerMaster, _
                                   ByVal fil As RenleTro.CabineTRACK.Evvero.TrailerLoad) As Boolean

    SaveTrailerLoad = False
    Dim strTable As String = Nothing
    ' Starts at one for the header row; the item loop adds one per item.
    Dim intExpectedRows As Integer = 1

    Try

      Using DCmd As SqlCommand = cn.CreateCommand()

        ' Header fields are bound as named parameters, while item values below are written into
        ' the command text itself.
        DCmd.Parameters.Add(sqlParameter("@Trailer", mst.Trailer, 25, False))
        DCmd.Parameters.Add(sqlParameter("@ShipDate", mst.ShipDate, True))
        DCmd.Parameters.Add(sqlParameter("@Status", mst.Status, 25, True))
        DCmd.Parameters.Add(sqlParameter("@CreateDate", mst.CreateDate, False))
        DCmd.Parameters.Add(sqlParameter("@Opened", mst.Opened))
        DCmd.Parameters.Add(sqlParameter("@OpenBy", mst.OpenBy, 25, True))
        DCmd.Parameters.Add(sqlParameter("@OpenByBase", mst.OpenByBase, 25, True))
        DCmd.Parameters.Add(sqlParameter("@Closed", mst.Closed))
        DCmd.Parameters.Add(sqlParameter("@ClosedBy", mst.ClosedBy, 25, True))
        DCmd.Parameters.Add(sqlParameter("@ClosedDate", mst.ClosedDate, True))
        DCmd.Parameters.Add(sqlParameter("@LastRefresh", mst.LastRefresh, True))

        strTable = TRAILERS

        ' With no item list or an empty one, the expected count stays 1 and the command text is
        ' the TRAILERS value alone.
        If Not fil.TrailerItems Is Nothing Then

          If fil.TrailerItems.Count > 0 Then
            ' For example, three items make the expected count 1 + 3 = 4.
            intExpectedRows += fil.TrailerItems.Count
            strTable &= ", " & TRAILERITEMS

            For Each rcd As RenleTro.CabineTRACK.Evvero.TrailerDetailRecord In fil.TrailerItems

              ' Each item becomes one INSERT statement ending in a semicolon and vbCrLf. String
              ' values go through sqlEscape with a per-column length, flags through sqlBoolean and
              ' the weight through sqlReal.
              strTable &= String.Format(
                "INSERT INTO " & TRAILERITEMS & " " &
                "([Load_Id], " &
                " [Trailer_Id], " &
                " [Identifier], " &
                " [OrderNumber], " &
                " [PlantItemName], " &
                " [ProductionNumber], " &
                " [ItemNumber], " &
                " [Quantity], " &
                " [UnitOfMeasure], " &
                " [ScheduleNumber], " &
                " [RFIDEPC], " &
                " [WeightBase], " &
                " [RFIDTID], " &
                " [Loaded], " &
                " [Unloaded], " &
                " [Exception], " &
                " [ManualOverride], " &
                " [BackOrdered], " &
                " [BackOrderReason], " &
                " [UserId], " &
                " [UserId2]) " &
                "VALUES " &
                "('{0}', " &
                " '{1}', " &
                " '{2}', " &
                " '{3}', " &
                " '{4}', " &
                " '{5}', " &
                " '{6}', " &
                " '{7}', " &
                " '{8}', " &
                " '{9}', " &
                " '{10}', " &
                " '{11}', " &
                " '{12}', " &
                " '{13}', " &
                " '{14}', " &
                " '{15}', " &
                " '{16}', " &
                " '{17}', " &
                " '{18}', " &
                " '{19}', " &
                " '{20}'); " & vbCrLf,
                rcd.Load_Id,
                rcd.Trailer_Id,
                rcd.Identifier,
                sqlEscape(rcd.OrderNumber, 30, True),
                sqlEscape(rcd.PlantItemName, 40, True),
                rcd.ProductionNumber,
                rcd.ItemNumber,
                rcd.Quantity,
                sqlEscape(rcd.UnitOfMeasure, 15, True),
                sqlEscape(rcd.ScheduleNumber, 30, True),
                sqlEscape(rcd.RFIDEPC, 35, True),
                sqlReal(rcd.WeightBase),
                sqlEscape(rcd.RFIDTID, 35, True),
                sqlBoolean(rcd.Loaded),
                sqlBoolean(rcd.Unloaded),
                sqlBoolean(rcd.Exception),
                sqlBoolean(rcd.ManualOverride),
                sqlBoolean(rcd.BackOrdered),
                sqlEscape(rcd.BackOrderReason, 100, True),
                sqlEscape(rcd.UserId, 40, True),
                sqlEscape(rcd.UserId2, 40, True))

            Next rcd
            ' Drops the final two characters, which are the vbCrLf after the last INSERT.
            strTable = strTable.Substring(0, strTable.Length - 2)
          End If
        End If

        DCmd.CommandText = strTable

        ' A count other than the expected total returns False, even though the statements have
        ' already run.
        SaveTrailerLoad = DCmd.ExecuteNonQuery() = intExpectedRows

      End Using

    Catch ex As Exception
      ' Set again here so that an exception thrown after the result was assigned still returns
      ' False.
      SaveTrailerLoad = False
      Logger.Write(LogLevel.Warn, "CabineTRACKCoreService.CabinetInnerUpdate message[{0}] skf[{1}] Looks like a primary key violation. Level 1 save. {2}", fil, ex.Message)
    End Try

  End Function

  ''' <summary>
  ''' Deletes the stamp rows for one load id on the caller's open connection. It returns True
  ''' whenever the command runs, and message is Nothing on success or holds the exception text on
  ''' failure.
  ''' </summary>
  Private Function DeleteTrailerDetails(ByVal cn As SqlConnection, _
                                        ByVal loadId As Long, _
                                        ByRef message As String) As Boolean

    DeleteTrailerDetails = False
    ' Cleared first so that a successful call always leaves message as Nothing.
    message = Nothing

    Try

      Using DCmd As SqlCommand = cn.CreateCommand()

        DCmd.CommandText = TRAILER_STAMP_DELETE
        DCmd.Parameters.AddWithValue("@lngFkey", loadId)

        ' The affected row count is ignored, so deleting zero rows still counts as success.
        DCmd.ExecuteNonQuery()

        DeleteTrailerDetails = True

      End Using

    Catch ex As Exception
      DeleteTrailerDetails = False
      message = ex.Message
      ' Failures are logged only as warnings and are not rethrown, so the caller must check the
      ' result.
      Logger.Write(LogLevel.Warn, "CabineTRACKCoreService.CabinetOuterUpdate message[{0}] skf[{1}]. {2}", ex.Message)
    End Try

  End Function

#End Region

End Class
