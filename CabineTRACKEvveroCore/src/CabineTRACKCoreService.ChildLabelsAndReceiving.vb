' These methods read and write component receiving and child label data over an open SqlConnection
' supplied by the caller; none of them opens or closes it. Each one builds a SqlCommand from that
' connection, using resource SQL text, inline SQL or a configured stored procedure. It then maps
' result rows or output parameters into ByRef results. Exceptions are caught and logged and come
' back as a False return, so callers must check the Boolean before trusting outputs. The item id
' that ReceiveComponents writes out is the same kind of key that SaveReceiveReferenceNumbers and
' ReceiveComponent take as input.
Imports RenleTro.CabineTRACK.Evvero.Core
Imports RenleTro.Logger
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports Westwind.Utilities
Imports RenleTro.RFID.EPCglobal
Imports System.ServiceModel

''' <summary>
''' Portion of CabineTRACK class relating specifically
''' to Component Receiving table and repository
''' </summary>
Partial Public Class CabineTRACKCoreService
    Implements RenleTro.CabineTRACK.Evvero.Core.ICoreService


    ''' <summary>
    ''' Loads every child label matching an order identifier and a production number, passed as
    ''' ComponentReceivingTableId. Each row becomes a ChildLabelRecord that includes CreateTime,
    ''' with SQL nulls converted through checkForSqlNull.
    ''' </summary>
    Private Function LoadChildLabelsByOrder(conn As SqlClient.SqlConnection, orderNumber As String, productionNumber As Integer,
                                             ByRef alabels As List(Of ChildLabelRecord)) As Boolean

        ' Starts True and only the catch sets it False, so a query that matches nothing still
        ' returns True with an empty list.
        Dim lSuccess As Boolean = True

        'Initialize the Return Table
        alabels = New List(Of ChildLabelRecord)

        ' The list is created before the Try, so a failure partway through reading leaves the rows
        ' already added in alabels even though the result is False.
        Try

            Using cmd As SqlCommand = conn.CreateCommand
                'Setup command
                cmd.CommandText = My.Resources.SelectPartChildLabelsByComponentReceivingItemId
                ' The order number goes in with an explicit VarChar type, while the production
                ' number's type is left to the helper overload.
                SqlHelper.appendParameter(cmd, "Identifier", SqlDbType.VarChar, orderNumber)
                SqlHelper.appendParameter(cmd, "ComponentReceivingTableId", productionNumber)

                'Execute Reader
                Using lReader As SqlDataReader = cmd.ExecuteReader
                    While lReader.Read

                        Dim arecord As New ChildLabelRecord With {
                            .OrderNumber = SqlHelper.checkForSqlNull(Of String)(lReader("OrderNumber")),
                            .ChildNumber = SqlHelper.checkForSqlNull(Of Integer)(lReader("ChildNumber")),
                            .Quantity = SqlHelper.checkForSqlNull(Of Integer)(lReader("Quantity")),
                            .ItemNumber = SqlHelper.checkForSqlNull(Of Integer)(lReader("ItemNumber")),
                            .Identifier = SqlHelper.checkForSqlNull(Of Integer)(lReader("Identifier")),
                            .RFIDEPC = SqlHelper.checkForSqlNull(Of String)(lReader("RFIDEPC")),
                            .CreateTime = SqlHelper.checkForSqlNull(Of DateTime)(lReader("CreateTime"))
                        }

                        alabels.Add(arecord)

                    End While

                    lSuccess = True
                End Using

            End Using

        Catch ex As Exception
            ' Only the exception message is logged here, not the exception object.
            lSuccess = False
            Logger.Log(LogLevel.Exception, My.Resources.EX_CORESERVICE_INJECTCHILDLABELRECORD, ex.Message)
        End Try

        Return lSuccess
    End Function

    ''' <summary>
    ''' Loads the child label records of the specified part label
    ''' and reports the error message of a failed load
    ''' </summary>
    Private Function LoadChildLabelsWithError(conn As SqlClient.SqlConnection, partlabelIdentifier As String,
                                              ByRef alabels As List(Of ChildLabelRecord), ByRef out_errorMessage As String) As Boolean

        ' Starts False and becomes True only after the reader has been read to the end, so any
        ' exception leaves it False.
        Dim lSuccess As Boolean = False

        'Initialize the Return Table
        alabels = New List(Of ChildLabelRecord)

        ' Cleared up front so that a successful call always reports Nothing as its message.
        out_errorMessage = Nothing

        Try

            Using cmd As SqlCommand = conn.CreateCommand
                'Setup command
                cmd.CommandText = "SELECT OrderNumber, ChildNumber, Quantity, ItemNumber, Identifier, RFIDEPC FROM ChildLabel WHERE PartLabelIdentifier = @Identifier"

                ' The inner Try catches command and reader failures and logs the SQL text. The
                ' outer one catches failures creating the command. Both copy the exception message
                ' into out_errorMessage.
                Try
                    ' AddWithValue infers the parameter type from the .NET value, here a String.
                    cmd.Parameters.AddWithValue("@Identifier", partlabelIdentifier)

                    'Execute Reader
                    Using lReader As SqlDataReader = cmd.ExecuteReader
                        While lReader.Read

                            Dim arecord As New ChildLabelRecord With {
                                .OrderNumber = SqlHelper.checkForSqlNull(Of String)(lReader("OrderNumber")),
                                .ChildNumber = SqlHelper.checkForSqlNull(Of Integer)(lReader("ChildNumber")),
                                .Quantity = SqlHelper.checkForSqlNull(Of Integer)(lReader("Quantity")),
                                .ItemNumber = SqlHelper.checkForSqlNull(Of Integer)(lReader("ItemNumber")),
                                .Identifier = SqlHelper.checkForSqlNull(Of Integer)(lReader("Identifier")),
                                .RFIDEPC = SqlHelper.checkForSqlNull(Of String)(lReader("RFIDEPC"))
                            }

                            alabels.Add(arecord)

                        End While

                        lSuccess = True
                    End Using

                Catch ex As Exception
                    out_errorMessage = ex.Message
                    Logger.Log(LogLevel.Exception, cmd.CommandText & " failed while loading child labels", ex)
                End Try

            End Using

        Catch ex As Exception
            out_errorMessage = ex.Message
            Logger.Log(LogLevel.Exception, "Unable to load child labels: {0}", ex.Message)
        End Try

        Return lSuccess
    End Function

    ''' <summary>
    ''' Reads the label identifier and item number of the specified
    ''' order and production number through the label counter stored procedure
    ''' </summary>
    Private Function LoadLabelCounter(conn As SqlClient.SqlConnection, orderNumber As String, productionNumber As Integer,
                                      ByRef out_labelIdentifier As Integer, ByRef out_itemNumber As String) As Boolean

        ' Outputs are reset first, so on failure or on an empty result the caller sees 0 and "0".
        Dim lSuccess As Boolean = False

        out_labelIdentifier = 0

        out_itemNumber = "0"

        Try

            Using cmd As SqlCommand = conn.CreateCommand
                'Setup command
                cmd.CommandText = App.Configuration.StoredProcedureSchema & "GetChildLabelCounter"
                ' The configured schema is joined directly to the procedure name, so it must carry
                ' its own separator; a prefix of "dbo." gives "dbo.GetChildLabelCounter".
                cmd.CommandType = CommandType.StoredProcedure

                Try
                    cmd.Parameters.AddWithValue("@Identifier", orderNumber)
                    cmd.Parameters.AddWithValue("@ComponentReceivingTableId", productionNumber)
                    ' @Counter is declared as an Int output parameter; SQL Server fills it when
                    ' the procedure ends.
                    cmd.Parameters.Add("@Counter", SqlDbType.Int)
                    cmd.Parameters("@Counter").Direction = ParameterDirection.Output

                    Using lReader As SqlDataReader = cmd.ExecuteReader
                        ' Each row overwrites the outputs, so if several rows come back the last
                        ' one wins.
                        While lReader.Read
                            out_labelIdentifier = SqlHelper.checkForSqlNull(Of Integer)(lReader("Identifier"))
                            ' ItemNumber is read as an Integer and then turned into text, so 42
                            ' becomes "42" and a SQL null becomes the text of the Integer default.
                            out_itemNumber = CStr(SqlHelper.checkForSqlNull(Of Integer)(lReader("ItemNumber")))
                        End While
                    End Using

                    ' This read comes after the reader's Using block because SqlClient fills
                    ' output parameters only once the reader is closed. A DBNull here makes CInt
                    ' throw, which lands in the inner catch and leaves the result False.
                    Dim lCounter As Integer = CInt(cmd.Parameters("@Counter").Value)

                    lSuccess = True

                Catch ex As Exception
                    Logger.Log(LogLevel.Exception, "Unable to read the label counter", ex)
                End Try

            End Using

        Catch ex As Exception
            Logger.Log(LogLevel.Exception, "Unable to load the label counter: {0}", ex.Message)
        End Try

        Return lSuccess
    End Function

#Region "ComponentReceiving"

    ''' <summary>
    '''Create a new component receiving itme
    ''' </summary>
    Private Function CreateComponentReceivingItem(conn As SqlClient.SqlConnection, partlabelIdentifier As String, packingSlipNumber As String, effectiveDate As DateTime, Optional preferredBinIdentifier As String = Nothing) As Boolean

        ' Inserts a receiving row keyed by the part label identifier, with packing slip, arrival
        ' date and an optional preferred bin.
        Dim lSuccess As Boolean = True

        Try

            Using cmd As SqlCommand = conn.CreateCommand
                'Setup command
                cmd.CommandText = My.Resources.InsertComponentReceiving
                SqlHelper.appendParameter(cmd, "Identifier", SqlDbType.VarChar, partlabelIdentifier)
                SqlHelper.appendParameter(cmd, "PackingSlipNumber", SqlDbType.VarChar, packingSlipNumber)
                SqlHelper.appendParameter(cmd, "ArrivedDate", effectiveDate)
                SqlHelper.appendParameter(cmd, "PreferredBinIdentifier", preferredBinIdentifier)

                ' The affected-row count is ignored, so True means only that the insert raised no
                ' exception.
                cmd.ExecuteNonQuery()

                lSuccess = True

            End Using

        Catch ex As Exception
            Logger.Log(LogLevel.Exception, My.Resources.EX_CORESERVICE_CREATECOMPONENTRECEIVING, ex)
            lSuccess = False
        End Try

        Return lSuccess

    End Function


    ''' <summary>
    ''' Attempts to receive specified part label record
    ''' </summary>
    ''' <returns>boolean value indicating whether part label was successfully received</returns>
    Private Function ReceiveComponents(conn As SqlClient.SqlConnection, partlabelIdentifier As String, packingSlipNumber As String, effectiveDateUTC As DateTime, IsManualReceive As Boolean, ByRef out_componentReceivingItemId As Integer, ByRef out_preferredBinIdentifier As String) As Boolean

        ' Runs the configured receive procedure for one part label, returning the new receiving
        ' item id and the preferred bin from the result rows.
        Dim lSuccess As Boolean = True

        ' Both outputs are reset so a failure leaves 0 and Nothing.
        out_componentReceivingItemId = 0

        out_preferredBinIdentifier = Nothing

        Try

            Using cmd As SqlCommand = conn.CreateCommand
                'Setup command
                cmd.CommandText = App.Configuration.ReceiveComponentsStoredProcedureName
                cmd.CommandType = CommandType.StoredProcedure

                SqlHelper.appendParameter(cmd, "identifier", partlabelIdentifier)
                ' The current output value, 0, is passed as the initial value. The parameter's
                ' value is read back after execution, once the reader is closed.
                SqlHelper.appendParameter(cmd, "ComponentReceivingItemId", out_componentReceivingItemId, SqlDbType.Int, , True)

                Using lReader As SqlDataReader = cmd.ExecuteReader
                    ' The last row's bin wins; with no rows the bin stays Nothing.
                    While lReader.Read
                        out_preferredBinIdentifier = SqlHelper.checkForSqlNull(Of String)(lReader("PreferredBinIdentifier"))
                    End While


                End Using

                ' The value is converted to String and then implicitly to the Integer output, so
                ' text such as "17" yields 17.
                out_componentReceivingItemId = SqlHelper.checkForSqlNull(Of String)(cmd.Parameters("ComponentReceivingItemId").Value)

            End Using

            lSuccess = True

        Catch ex As Exception
            Logger.Log(LogLevel.Exception, My.Resources.SE_ALERT_CORESERVICE_RECEIVECOMPONENTS, ex)
            lSuccess = False
        End Try

        Return lSuccess

    End Function

    ''' <summary>
    ''' Save the Purchase Order and Invoice reference numbers related
    ''' to the specified ComponentReceivingItem
    ''' </summary>
    Private Function SaveReceiveReferenceNumbers(conn As SqlClient.SqlConnection, componentReceivingItemId As Integer, purchaseOrderNumber As String, invoiceReferenceNumber As String) As Boolean

        ' Writes purchase order and invoice numbers onto an existing receiving row.
        Dim lSuccess As Boolean = True

        Try

            Using cmd As SqlCommand = conn.CreateCommand
                'Setup command
                cmd.CommandText = My.Resources.UpdateComponentReceivingReferenceNumbers
                SqlHelper.appendParameter(cmd, "ComponentReceivingTableId", componentReceivingItemId)

                ' Blank or whitespace-only values are sent as DBNull, so "  " is stored as NULL
                ' rather than as spaces; the same rule applies to the invoice number below.
                If (String.IsNullOrWhiteSpace(purchaseOrderNumber)) Then
                    SqlHelper.appendParameter(cmd, "PurchaseOrderNumber", DBNull.Value)
                Else
                    SqlHelper.appendParameter(cmd, "PurchaseOrderNumber", purchaseOrderNumber)
                End If


                If (String.IsNullOrWhiteSpace(invoiceReferenceNumber)) Then
                    SqlHelper.appendParameter(cmd, "InvoiceNumber", DBNull.Value)
                Else
                    SqlHelper.appendParameter(cmd, "InvoiceNumber", invoiceReferenceNumber)
                End If

                ' The affected-row count is not checked; success means only that no exception
                ' occurred.
                cmd.ExecuteNonQuery()
            End Using


            lSuccess = True

        Catch ex As Exception
            Logger.Log(LogLevel.Exception, My.Resources.EX_CORESERVICE_SAVERECEIVEREFERENCENUMBERS, ex)
            lSuccess = False
        End Try

        Return lSuccess

    End Function

    ''' <summary>
    ''' Attempts to receive specified Component
    ''' </summary>
    ''' <param name="arrivalCodeIdentifier">value identifying arrival code 
    ''' for receiving component</param>
    ''' <returns>boolean value indicating whether label was successfully received</returns>
    Private Function ReceiveComponent(conn As SqlClient.SqlConnection, arrivalCodeIdentifier As String, componentReceivingItemId As Integer) As Boolean

        ' Success depends on the count returned by ExecuteNonQuery: 0 gives True, while 1 affected
        ' row or -1 (reported when the SQL sets NOCOUNT ON) gives False.
        Dim lSuccess As Boolean = True

        Try

            Using cmd As SqlCommand = conn.CreateCommand
                'Setup command
                cmd.CommandText = My.Resources.ReceiveComponent
                ' The arrival code and the item id are the only inputs the resource SQL receives.
                SqlHelper.appendParameter(cmd, "ArrivalCodeIdentifier", arrivalCodeIdentifier)
                SqlHelper.appendParameter(cmd, "ComponentReceivingItemId", componentReceivingItemId)

                'variance is that this method should return 
                '0 for success rather than number of records modified
                'since number of records modified should be 1
                lSuccess = (cmd.ExecuteNonQuery = 0)

            End Using

        Catch ex As Exception
            ' An exception yields False just like a nonzero count, so callers cannot tell the two
            ' apart from the return value.
            Logger.Log(LogLevel.Exception, My.Resources.EX_CORESERVICE_RECEIVECOMPONENT, ex)
            lSuccess = False
        End Try

        Return lSuccess
    End Function


#End Region

End Class
