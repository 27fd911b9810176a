' Writes trailer detail records to the database through a SqlCommand the caller supplies: one
' helper inserts a full row and the other updates the load-state columns of the row matching
' RecordId. Each helper clears the command's parameters, sets its text from SQL.TrailerDetail,
' binds the record's fields, runs it through ConnectionManager.ExecuteNonQuery and returns True
' only when that call returns SQL.ReturnValue.Success. Outside Debug builds, exceptions are
' logged, formatted into the ByRef exceptionDetail and passed to exc.HandleServiceException, and
' the helper returns False. In Debug builds the Try is compiled out, so exceptions reach the
' caller.
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports RenleTro
Imports RenleTro.CabineTRACK.Evvero
Imports RenleTro.CabineTRACK.Evvero.Core
Imports RenleTro.Logger
Imports Westwind.Utilities
Imports Packages
Imports RenleTro.RFID.EPCglobal


Partial Public Class CabineTRACKCoreService
    Implements ICoreService
#Region "Enabled Trailer Details"
#Region "Internal Method"
    ''' <summary>
    ''' Binds every TrailerDetailRecord field, including RecordId, so the caller must assign the
    ''' record's id before calling.
    ''' </summary>
    Private Function InsertTrailerDetail(ByVal command As SqlCommand, ByVal trailerDetail As TrailerDetailRecord, ByRef exceptionDetail As String) As Boolean
        Dim result = False
        ' Reset first, so a caller that reuses the same variable across calls sees Nothing after a
        ' successful call.
        exceptionDetail = Nothing
#If Not Debug Then
        Try
#End If
            ' The command is reused across calls, so the previous statement's parameters are
            ' removed before this statement's parameters are added.
            command.Parameters.Clear()
            command.CommandText = SQL.TrailerDetail.insert

            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterRecordId, trailerDetail.RecordId))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterLoadId, trailerDetail.Load_Id))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterTrailerId, trailerDetail.Trailer_Id))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterIdentifier, trailerDetail.Identifier))
            ' Text fields use the overload that takes a length and a flag, while ids, numbers and
            ' flags use the two-argument form.
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterOrderNumber, trailerDetail.OrderNumber, 50, True))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterPlantItemName, trailerDetail.PlantItemName, 512, True))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterProductionNumber, trailerDetail.ProductionNumber))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterItemNumber, trailerDetail.ItemNumber))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterQuantity, trailerDetail.Quantity))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterUnitOfMeasure, trailerDetail.UnitOfMeasure, 64, True))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterScheduleNumber, trailerDetail.ScheduleNumber, 128, True))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterRFIDTagEPC, trailerDetail.RFIDEPC, 72, True))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterRFIDUID, trailerDetail.RFIDUID))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterRFIDTagTID, trailerDetail.RFIDTID, 64, True))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterLoaded, trailerDetail.Loaded))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterUnloaded, trailerDetail.Unloaded))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterException, trailerDetail.Exception))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterManualOverride, trailerDetail.ManualOverride))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterBackOrdered, trailerDetail.BackOrdered))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterBackOrderReason, trailerDetail.BackOrderReason, 512, True))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterUserId, trailerDetail.UserId, 128, True))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterUserId2, trailerDetail.UserId2, 128, True))
            ' A value other than Success, such as one from a statement that inserted nothing,
            ' yields False but leaves exceptionDetail as Nothing.
            result = ConnectionManager.ExecuteNonQuery(command) = SQL.ReturnValue.Success
#If Not Debug Then
        Catch ex As Exception
            log.LogException(ex)
            ' If ExecuteNonQuery throws, result has not been assigned yet, so the method still
            ' returns False.
            exceptionDetail = EXCEPTION.ExceptionFormatter(ex)
            Logger.Log(LogLevel.Error, E.ServiceMessage.unhandled_exception_X, EXCEPTION.ExceptionFormatter(ex))
            ' Runs after the exception is logged twice and copied into exceptionDetail, so those
            ' steps are done even if this handler raises a fault.
            exc.HandleServiceException()
        End Try
#End If
        Return result
    End Function
    ''' <summary>
    ''' Only the RFID TID and UID, the load, unload, exception, override and back-order values, and
    ''' both user ids are bound; load, trailer, order, item and quantity cannot change through this
    ''' path.
    ''' </summary>
    Private Function UpdateTrailerDetail(ByVal command As SqlCommand, ByVal trailerDetail As TrailerDetailRecord, ByRef exceptionDetail As String) As Boolean
        Dim result = False
        exceptionDetail = Nothing
#If Not Debug Then
        Try
#End If
            ' Clearing matters here as well, because this helper may run on the same command right
            ' after the insert helper.
            command.Parameters.Clear()
            command.CommandText = SQL.TrailerDetail.update

            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterRFIDTagTID, trailerDetail.RFIDTID, 64, True))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterLoaded, trailerDetail.Loaded))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterUnloaded, trailerDetail.Unloaded))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterException, trailerDetail.Exception))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterManualOverride, trailerDetail.ManualOverride))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterBackOrdered, trailerDetail.BackOrdered))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterBackOrderReason, trailerDetail.BackOrderReason, 512, True))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterUserId, trailerDetail.UserId, 128, True))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterUserId2, trailerDetail.UserId2, 128, True))
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterRFIDUID, trailerDetail.RFIDUID))
            ' RecordId selects the row to change, so the record passed in must carry the id it was
            ' stored under.
            command.Parameters.Add(CreateNewParameter(SQL.TrailerDetail.parameterRecordId, trailerDetail.RecordId))

            ' Uses the same success test as the insert, so an update the statement reports as
            ' unsuccessful returns False with no exceptionDetail.
            result = ConnectionManager.ExecuteNonQuery(command) = SQL.ReturnValue.Success
#If Not Debug Then
        Catch ex As Exception
            log.LogException(ex)
            exceptionDetail = EXCEPTION.ExceptionFormatter(ex)
            ' Sets result to False explicitly, in case the exception was raised after it was
            ' assigned.
            result = False
            Logger.Log(LogLevel.Error, E.ServiceMessage.unhandled_exception_X, EXCEPTION.ExceptionFormatter(ex))
            exc.HandleServiceException()
        End Try
#End If
        Return result
    End Function
#End Region
#End Region
End Class
