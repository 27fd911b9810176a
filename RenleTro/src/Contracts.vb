Imports System.ServiceModel

Namespace RenleTro.CabineTRACK.Evvero.Core

    ''' <summary>
    ''' The API the stations (scanners) call.
    ''' </summary>
    <ServiceContract>
    Public Interface ICoreService
        ''' <summary>
        ''' ICoreUIService also declares GetVersion, so a class implementing both contracts must
        ''' satisfy each declaration, either with one method that implements both or with two
        ''' separate methods.
        ''' </summary>
        <OperationContract> Function GetVersion() As String
        ''' <summary>
        ''' Every other operation in this contract except GetVersion takes an auth token as its
        ''' first argument, spelled Authtoken in some of them.
        ''' </summary>
        <OperationContract> Function AuthenticateStation(ByVal ActivationKey As String) As CoreAuthResponse
        ''' <summary>
        ''' This is not marked IsOneWay, so it is still request-reply: the station waits for the
        ''' service to finish even though nothing is returned.
        ''' </summary>
        <OperationContract> Sub StationLogOff(ByVal AuthToken As String)
        <OperationContract> Function ChildLabelRequest(ByVal AuthToken As String, ByVal OrderNumber As String, ByVal ProductionNumber As Integer) As ChildLabelResponse
        <OperationContract> Function LogObservation(ByVal AuthToken As String, ByVal Obs As Observation) As CoreResponse
        <OperationContract> Function SetStationStatus(ByVal AuthToken As String, ByVal Status As StationStatus) As CoreResponse
        <OperationContract> Function GetMiscLabelCount(ByVal Authtoken As String, ByVal WorkOrder As String, ByVal ProdNbr As Integer) As MiscLabelCountResponse
        <OperationContract> Function LogMiscLabel(ByVal Authtoken As String, ByVal LabelType As String, ByVal MiscLabel As MiscLabelRecord) As CoreResponse
        <OperationContract> Function GetTrailerList(ByVal AuthToken As String) As TrailerListResponse
        <OperationContract> Function GetActiveEmployees(ByVal AuthToken As String) As EmployeeListResponse
        <OperationContract> Function GetPartDescriptions(ByVal AuthToken As String) As PartDescriptionResponse
        ''' <summary>
        ''' The station supplies the item number, identifier, part type and Mnum itself, while
        ''' GetMiscLabelData needs only the work order.
        ''' </summary>
        <OperationContract> Function GetMiscLabel(ByVal AuthToken As String, ByVal WrkOrder As String, ByVal ItmNbr As Integer, ByVal Identifier As Integer, ByVal PartsItmType As Short, ByVal Mnum As Integer) As MiscLabelResponse
        <OperationContract> Function GetMiscLabelData(ByVal AuthToken As String, ByVal WorkOrder As String) As MiscLabelDataResponse
        <OperationContract> Function GetMiscLabelDataItem(ByVal Authtoken As String, ByVal WorkOrder As String, ByVal ProdNbr As Integer, ByVal Mnum As Integer) As MiscLabelDataItemResponse
    End Interface

    ''' <summary>
    ''' The admin API; subscribers get station and service notices through the callback.
    ''' </summary>
    <ServiceContract(CallbackContract:=GetType(ICoreUIServiceEvents), SessionMode:=SessionMode.Required)>
    Public Interface ICoreUIService
        <OperationContract> Function GetVersion() As String
        ''' <summary>
        ''' Subscribe and Unsubscribe return nothing; the notices that follow arrive through
        ''' ICoreUIServiceEvents on the same session.
        ''' </summary>
        <OperationContract> Sub Subscribe()
        <OperationContract> Sub Unsubscribe()
        <OperationContract> Function GetAllStations() As List(Of StationInfo)
        <OperationContract> Function UpdateStationList() As Boolean
        <OperationContract> Function GetServiceStatuses() As List(Of ServiceStatus)
        <OperationContract> Function GetStationList() As List(Of StationMaster)
        <OperationContract> Function InsertStation(ByVal StnMaster As StationMaster) As Boolean
        <OperationContract> Function UpdateStation(ByVal StnMaster As StationMaster) As Boolean
        ''' <summary>
        ''' Stations are deleted by a line-number string, while InsertStation and UpdateStation take
        ''' a whole StationMaster.
        ''' </summary>
        <OperationContract> Function DeleteStation(ByVal LineNumber As String) As Boolean
    End Interface

    ''' <summary>
    ''' No ServiceContract attribute is needed here, because ICoreUIService names this interface as
    ''' its CallbackContract.
    ''' </summary>
    Public Interface ICoreUIServiceEvents
        ''' <summary>
        ''' IsOneWay lets the service send a notice without waiting for the client to process it.
        ''' One-way operations cannot return a value, so both members must be Subs.
        ''' </summary>
        <OperationContract(IsOneWay:=True)> Sub StationEvent(ByVal EventType As StationEventType, ByVal Station As StationInfo)
        <OperationContract(IsOneWay:=True)> Sub ServiceStateChanged(ByVal Status As ServiceStatus)
    End Interface

End Namespace
