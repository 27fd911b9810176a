Namespace RenleTro.CabineTRACK.Evvero

    ''' <summary>
    ''' Dates that are never set read as the zero Date, 1 January of year 1, and flags as False.
    ''' </summary>
    Public Class TrailerMaster
        Public Property RecordId As Integer
        Public Property Trailer As String
        Public Property ShipDate As Date
        Public Property Status As String
        Public Property CreateDate As Date
        Public Property Opened As Boolean
        Public Property OpenBy As String
        Public Property OpenByBase As String
        Public Property Closed As Boolean
        Public Property ClosedBy As String
        Public Property ClosedDate As Date
        Public Property LastRefresh As Date
    End Class

    Public Class TrailerLoad
        Public Property RecordId As Integer
        Public Property Trailer As String
        Public Property ShipDate As Date
        ''' <summary>
        ''' Nothing until assigned, unlike the lists that the response classes create.
        ''' </summary>
        Public Property TrailerItems As IList(Of TrailerDetailRecord)
    End Class

    Public Class TrailerDetailRecord
        ''' <summary>
        ''' RecordId, Load_Id and Trailer_Id are Long, while TrailerMaster and TrailerLoad use
        ''' Integer for RecordId, so values passed between them need a narrowing conversion.
        ''' </summary>
        Public Property RecordId As Long
        Public Property Load_Id As Long
        Public Property Trailer_Id As Long
        Public Property Identifier As Integer
        Public Property OrderNumber As String
        Public Property PlantItemName As String
        Public Property ProductionNumber As Integer
        Public Property ItemNumber As Integer
        Public Property Quantity As Integer
        Public Property UnitOfMeasure As String
        Public Property ScheduleNumber As String
        Public Property RFIDEPC As String
        Public Property RFIDUID As Long
        Public Property RFIDTID As String
        Public Property WeightBase As Double
        Public Property DateIssued As Date
        ''' <summary>
        ''' Loaded, Unloaded, Exception, ManualOverride and BackOrdered are independent flags;
        ''' nothing here keeps them mutually exclusive.
        ''' </summary>
        Public Property Loaded As Boolean
        Public Property Unloaded As Boolean
        Public Property Exception As Boolean
        Public Property ManualOverride As Boolean
        Public Property BackOrdered As Boolean
        Public Property BackOrderReason As String
        Public Property UserId As String
        Public Property UserId2 As String
    End Class

End Namespace
