''' <summary>
''' Names of the statements, procedures, parameters and columns the core service uses; the
''' schema in sql/Evvero_RFID.sql holds the same names.
''' </summary>
Friend NotInheritable Class Config
    Friend Const ObservationInsertSQL As String = "INSERT INTO Observations (ObservationTime, Identifier, RFIDEPC) VALUES (@ObservationTime, @ID, @RFIDEPC)"
    Friend Const ObservationUpdateSQL As String = "UPDATE Locations SET Name = @LocationName, ComponentWidth = @ComponentWidth, ComponentHeight = @ComponentHeight, Records = @LocationRecords, LocationTimestamp = @LocationTimestamp, Quantity = @Quantity, Description = @LocationDescription WHERE LocationId = @LocationID"
    Friend Const ObservationRecordInsertSQL As String = "INSERT INTO ChildLabel (OrderNumber, ChildNumber, Quantity, ItemNumber, Identifier, RFIDEPC, CreateTime, PlantItemName, ProductionNumber, OrderQuantity, UnitOfMeasure) VALUES (@OrderNumber, @ChildNumber, @Quantity, @ItemNumber, @Label, @RFIDEPC, @Timestamp, @PlantItemName, @ProductionNumber, @OrderQuantity, @UnitOfMeasure)"
    ''' <summary>
    ''' appendParameter applies a size only when it is above zero, so passing this value sets an
    ''' explicit size of 255 on the parameter.
    ''' </summary>
    Friend Const DefaultParameterSize As Integer = 255
    Friend Const ParamNameObservationTime As String = "@ObservationTime"
    Friend Const ParamNameID As String = "@ID"
    Friend Const ParamNameRFIDEPC As String = "@RFIDEPC"
    Friend Const ParamNameLocationName As String = "@LocationName"
    Friend Const ParamNameLocationID As String = "@LocationID"
    Friend Const ParamNameComponentWidth As String = "@ComponentWidth"
    Friend Const ParamNameComponentHeight As String = "@ComponentHeight"
    Friend Const ParamNameLocationRecords As String = "@LocationRecords"
    Friend Const ParamNameLocationTimestamp As String = "@LocationTimestamp"
    Friend Const ParamNameQuantity As String = "@Quantity"
    Friend Const ParamNameLocationDescription As String = "@LocationDescription"
    Friend Const ParamNameOrderNumber As String = "@OrderNumber"
    Friend Const ParamNameChildNumber As String = "@ChildNumber"
    Friend Const ParamNameItemNumber As String = "@ItemNumber"
    Friend Const ParamNameLabel As String = "@Label"
    Friend Const ParamNameTimestamp As String = "@Timestamp"
    Friend Const ParamNamePlantItemName As String = "@PlantItemName"
    Friend Const ParamNameProductionNumber As String = "@ProductionNumber"
    Friend Const ParamNameOrderQuantity As String = "@OrderQuantity"
    Friend Const ParamNameUnitOfMeasure As String = "@UnitOfMeasure"
End Class

Friend NotInheritable Class QueryStrings
    ''' <summary>
    ''' The same text is the schema prefix in dbo.GP_USP_IVMDGetBuildLabelData under CfgFileRecord.
    ''' </summary>
    Friend Const SQL_CLIENT_LIB As String = "dbo"
    ''' <summary>
    ''' Parameter names carry the @ prefix, while the _FIELD constants below are bare column names
    ''' read from result rows.
    ''' </summary>
    Friend Const WORK_ORDER_PARAM As String = "@WorkOrder"
    Friend Const PRODUCTION_NUMBER_PARAM As String = "@ProductionNumber"
    Friend Const MNUM_PARAM As String = "@MNum"
    Friend Const STATION_MASTER_ID_PARAM As String = "@StationMasterId"
    Friend Const ITEM_CODE_PARAM As String = "@ItemCode"
    Friend Const MISC_LABEL_BARCODE_PARAM As String = "@MiscLabelBarcode"
    Friend Const REC_ID_FIELD As String = "RecId"
    Friend Const PROD_NUM_FIELD As String = "ProductionNumber"
    Friend Const PACKAGE_NUM_FIELD As String = "PackageNumber"
    Friend Const ITEM_NAME_FIELD As String = "ItemName"
    Friend Const QTY_FIELD As String = "Qty"
    Friend Const UOM_FIELD As String = "UOM"
    Friend Const CURR_ITEM_NAME_FIELD As String = "CurrItemName"
    Friend Const WOOD_TYPE_FIELD As String = "WoodType"
    Friend Const FINISH_FIELD As String = "Finish"
    Friend Const SHEEN_FIELD As String = "Sheen"
    Friend Const SPATTER_FIELD As String = "Spatter"
    Friend Const DISTRESSING_FIELD As String = "Distressing"
    Friend Const SCHEDULE_NUM_FIELD As String = "ScheduleNumber"
    ''' <summary>
    ''' The constant is named for a delivery date, but the column it reads is CompletedByDate.
    ''' </summary>
    Friend Const DELIVERY_DATE_FIELD As String = "CompletedByDate"
    Friend Const WO_NUM_FIELD As String = "WorkOrder"
    Friend Const ITEM_TYPE_FIELD As String = "ItemType"
    Friend Const MNUM_FIELD As String = "MNum"
    ''' <summary>
    ''' Both statements return one count and change nothing. Their failures are reported with
    ''' EXECUTE_COMMAND_WITH_RESULT_FAIL_RESPONSE and EXECUTE_COMMAND_WITHOUT_RESULT_FAIL_RESPONSE.
    ''' </summary>
    Friend Const EXECUTE_COMMAND_WITH_RESULT_SQL As String = "SELECT COUNT(*) FROM StationMaster"
    Friend Const EXECUTE_COMMAND_WITHOUT_RESULT_SQL As String = "SELECT COUNT(*) FROM Layouts"
    ''' <summary>
    ''' Each response has one {0} placeholder for String.Format. For example, formatting this one
    ''' with "timeout" gives "Reading the misc label data failed: timeout".
    ''' </summary>
    Friend Const GET_MISC_LABEL_DATA_QUERY_FAIL_RESPONSE As String = "Reading the misc label data failed: {0}"
    Friend Const GET_MISC_LABEL_DATA_FAIL_RESPONSE As String = "Loading the misc label data failed: {0}"
    Friend Const GET_MISC_LABEL_COUNT_FAIL_RESPONSE As String = "Counting the misc labels failed: {0}"
    Friend Const REFRESH_STATION_FAIL_RESPONSE As String = "Refreshing the station failed: {0}"
    Friend Const EXECUTE_COMMAND_WITH_RESULT_FAIL_RESPONSE As String = "The station table cannot be read: {0}"
    Friend Const EXECUTE_COMMAND_WITHOUT_RESULT_FAIL_RESPONSE As String = "The label tables cannot be read: {0}"
End Class

Friend NotInheritable Class USUSN_Item
    ''' <summary>
    ''' The names in this class and the two after it are column names kept exactly as the source
    ''' tables spell them.
    ''' </summary>
    Friend Const USUSN_CustomerPONumber As String = "USUSN_CustomerPONumber"
    Friend Const USUSN_ItemNo As String = "USUSN_ItemNo"
    Friend Const USUSN_UserDefined1 As String = "USUSN_UserDefined1"
    Friend Const ITMD_ShortDesc As String = "ITMD_ShortDesc"
    Friend Const USUSN_QtyToBuild As String = "USUSN_QtyToBuild"
    Friend Const USUSN_QtyOrdered As String = "USUSN_QtyOrdered"
    Friend Const UNOM_UOfM As String = "UNOM_UOfM"
End Class

Friend NotInheritable Class EMWD
    Friend Const EMWD_ID As String = "EMWD_ID"
    Friend Const EMWD_First_Name As String = "EMWD_First_Name"
    Friend Const EMWD_Inactive As String = "EMWD_Inactive"
End Class

Friend NotInheritable Class PARNTVND
    Friend Const PARNTVND_ID As String = "PARNTVND_ID"
    Friend Const PARNTVND_ItemText As String = "PARNTVND_ItemText"
    ''' <summary>
    ''' Unlike the other constants in this class, these two are not full column names and carry no
    ''' PARNTVND_ prefix.
    ''' </summary>
    Friend Const PARNTVND_Component As String = "_Component"
    Friend Const PARNTVND_Visible As String = "Visible"
End Class

Friend NotInheritable Class CfgFileRecord
    ''' <summary>
    ''' One shared instance, created on first access to the class, so callers read
    ''' GetItem.GP_USP_IVMDGetBuildLabelData instead of constructing their own.
    ''' </summary>
    Friend Shared ReadOnly GetItem As New CfgFileRecord()
    ''' <summary>
    ''' The auto-property initializer gives a fixed, read-only, schema-qualified procedure name.
    ''' </summary>
    Friend ReadOnly Property GP_USP_IVMDGetBuildLabelData As String = "dbo.GP_USP_IVMDGetBuildLabelData"
End Class

Friend NotInheritable Class SQL
    Friend NotInheritable Class TrailerDetail
        ''' <summary>
        ''' The insert lists 22 columns, and all 22 placeholders have a parameter constant below. A
        ''' command built from it must supply every one of them, including UserId2 and RFIDUID.
        ''' </summary>
        Friend Const insert As String = "INSERT INTO TrailerDetail (RecordId, Load_Id, Trailer_Id, Identifier, OrderNumber, PlantItemName, ProductionNumber, ItemNumber, Quantity, UnitOfMeasure, ScheduleNumber, RFIDEPC, RFIDUID, RFIDTID, Loaded, Unloaded, Exception, ManualOverride, BackOrdered, BackOrderReason, UserId, UserId2) VALUES (@RecordId, @Load_Id, @Trailer_Id, @Identifier, @OrderNumber, @PlantItemName, @ProductionNumber, @ItemNumber, @Quantity, @UnitOfMeasure, @ScheduleNumber, @RFIDEPC, @RFIDUID, @RFIDTID, @Loaded, @Unloaded, @Exception, @ManualOverride, @BackOrdered, @BackOrderReason, @UserId, @UserId2)"
        Friend Const update As String = "UPDATE TrailerDetail SET RFIDTID = @RFIDTID, Loaded = @Loaded, Unloaded = @Unloaded, Exception = @Exception, ManualOverride = @ManualOverride, BackOrdered = @BackOrdered, BackOrderReason = @BackOrderReason, UserId = @UserId, UserId2 = @UserId2, RFIDUID = @RFIDUID WHERE RecordId = @RecordId"
        Friend Const parameterRecordId As String = "@RecordId"
        Friend Const parameterLoadId As String = "@Load_Id"
        Friend Const parameterTrailerId As String = "@Trailer_Id"
        Friend Const parameterIdentifier As String = "@Identifier"
        Friend Const parameterOrderNumber As String = "@OrderNumber"
        Friend Const parameterPlantItemName As String = "@PlantItemName"
        Friend Const parameterProductionNumber As String = "@ProductionNumber"
        Friend Const parameterItemNumber As String = "@ItemNumber"
        Friend Const parameterQuantity As String = "@Quantity"
        Friend Const parameterUnitOfMeasure As String = "@UnitOfMeasure"
        Friend Const parameterScheduleNumber As String = "@ScheduleNumber"
        Friend Const parameterRFIDTagEPC As String = "@RFIDEPC"
        Friend Const parameterRFIDUID As String = "@RFIDUID"
        Friend Const parameterRFIDTagTID As String = "@RFIDTID"
        Friend Const parameterLoaded As String = "@Loaded"
        Friend Const parameterUnloaded As String = "@Unloaded"
        Friend Const parameterException As String = "@Exception"
        Friend Const parameterManualOverride As String = "@ManualOverride"
        Friend Const parameterBackOrdered As String = "@BackOrdered"
        Friend Const parameterBackOrderReason As String = "@BackOrderReason"
        Friend Const parameterUserId As String = "@UserId"
        Friend Const parameterUserId2 As String = "@UserId2"
    End Class
    Friend Enum ReturnValue
        ''' <summary>
        ''' Success is the only member, with value 1.
        ''' </summary>
        Success = 1
    End Enum
End Class

Friend NotInheritable Class ConnectionManager
    ''' <summary>
    ''' Runs the command and gives the rows it changed.
    ''' </summary>
    Friend Shared Function ExecuteNonQuery(ByVal Command As SqlClient.SqlCommand) As Integer
        ' Returns the affected-row count from ADO.NET, or -1 for statements such as SELECT. The
        ' command's connection must already be open, or SqlCommand throws.
        Return Command.ExecuteNonQuery()
    End Function
End Class

''' <summary>
''' Parameter and null helpers of the component receiving queries.
''' </summary>
Friend NotInheritable Class SqlHelper

    ''' <summary>
    ''' If(Value, DBNull.Value) turns a Nothing value into DBNull.Value, so a missing value is sent
    ''' as SQL NULL rather than leaving the parameter unset.
    ''' </summary>
    Friend Shared Sub appendParameter(ByVal Cmd As SqlClient.SqlCommand, ByVal Name As String, ByVal Type As SqlDbType, ByVal Value As Object)
        Cmd.Parameters.Add(Name, Type).Value = If(Value, DBNull.Value)
    End Sub

    Friend Shared Sub appendParameter(ByVal Cmd As SqlClient.SqlCommand, ByVal Name As String, ByVal Value As Object,
                                      Optional ByVal Type As SqlDbType = SqlDbType.Variant, Optional ByVal Size As Integer = 0,
                                      Optional ByVal IsOutput As Boolean = False)
        ' AddWithValue infers the SQL type from the runtime type of the value. Variant acts here
        ' as "keep that inferred type", and a Size of 0 likewise leaves the inferred size.
        Dim Param As SqlClient.SqlParameter = Cmd.Parameters.AddWithValue(Name, If(Value, DBNull.Value))
        If Type <> SqlDbType.Variant Then Param.SqlDbType = Type
        If Size > 0 Then Param.Size = Size
        ' InputOutput, not Output, keeps the supplied value as input while letting the server
        ' write a value back into Param.Value after execution.
        If IsOutput Then Param.Direction = ParameterDirection.InputOutput
    End Sub

    Friend Shared Function checkForSqlNull(Of T)(ByVal Value As Object) As T
        ' Nothing and DBNull both give the default of T. For example, checkForSqlNull(Of
        ' Integer)(DBNull.Value) gives 0, and checkForSqlNull(Of String)(Nothing) gives Nothing.
        Return If(Value Is Nothing OrElse IsDBNull(Value), Nothing, CType(Value, T))
    End Function

End Class

''' <summary>
''' The two stores whose open state the system manager reports.
''' </summary>
Friend NotInheritable Class CTrackDbFact
    ''' <summary>
    ''' These display names label the two stores in the system manager's open-state report.
    ''' </summary>
    Friend Const TypeName As String = "CabineTRACK Database"
End Class

Friend NotInheritable Class CTrackDbLocl
    Friend Const TypeName As String = "Evvero Database"
End Class
