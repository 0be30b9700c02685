Imports System.ServiceModel
Imports System.ServiceModel.Description

''' <summary>
''' No values are given, so the members number 0 to 5 in declaration order (Added = 0,
''' ErrorStateChanged = 5). Inserting or reordering members changes those numbers.
''' </summary>
Public Enum StationEventType
    Added
    ConnectionStatusChanged
    Modified
    Removed
    StatusChanged
    ErrorStateChanged
End Enum

''' <summary>
''' This delegate mirrors the ServiceStateChanged callback signature, and StationChangedDelegate
''' below mirrors StationChanged. Change each one together with its callback.
''' </summary>
Public Delegate Sub ServiceStateChangedDelegate(Status As ServiceStatus)

''' <summary>
''' Both callbacks are one-way, so the service gets no reply from the UI and does not learn
''' whether the client's handler succeeded.
''' </summary>
Public Delegate Sub StationChangedDelegate(EventType As StationEventType, StnInfo As StationInfo)

''' <summary>
''' The purpose of this callback service is to provide notification to the client of events.
''' </summary>
Public Interface ICoreUIServiceEvents

    ''' <summary>
    ''' Triggers an event, indicating a state change in a station
    ''' </summary>
    ''' <param name="EventType">Event Type to trigger</param>
    ''' <param name="StnInfo">Station object to use</param>
    <OperationContract(IsOneWay:=True)>
    Sub StationChanged(EventType As StationEventType, StnInfo As StationInfo)

    ''' <summary>
    ''' Triggers an event, indicating a state change of (DB/Event)Service
    ''' </summary>
    ''' <param name="DBStatus">Status object containing the status, description, etc...</param>
    <OperationContract(IsOneWay:=True)>
    Sub ServiceStateChanged(DBStatus As ServiceStatus)
End Interface

''' <summary>
''' Service Contract for ICoreUIService is an internal service, NOT intended to face the public, only the UI.
''' </summary>
<ServiceContract(CallbackContract:=GetType(ICoreUIServiceEvents))>
Public Interface ICoreUIService

    ''' <summary>
    ''' None of the operations in this contract take an AuthToken, unlike the station contracts
    ''' in Core.vb.
    ''' </summary>
    <OperationContract()>
    Function GetVersion() As String

    ''' <summary>
    ''' Subscribes the client to the Callback methods
    ''' </summary>
    ''' <remarks></remarks>
    <OperationContract()>
    Sub Subscribe()

    ''' <summary>
    ''' Unsubscribes the client from the Callback methods
    ''' </summary>
    ''' <remarks></remarks>
    <OperationContract()>
    Sub Unsubscribe()

    ''' <summary>
    ''' Triggers the CS logic to calculate specified station information, like location, errors, inventory status, etc... and returns an information object.
    ''' </summary>
    ''' <returns>Returns a list of StationInfo objects, each one contains information such as location, status, error state.</returns>
    ''' <remarks>(Invoked by client via GUI)</remarks>
    <OperationContract()>
    Function GetAllStations() As List(Of StationInfo)

    ''' <summary>
    ''' Like the station and AntennaMaster edits below, this reports only True or False, so no
    ''' ErrorCode reaches the UI.
    ''' </summary>
    <OperationContract()>
    Function UpdateStationList() As Boolean

    ''' <summary>
    ''' Returns the state of the AMS/ActiveMQ components for this server(node)
    ''' </summary>
    ''' <remarks></remarks>
    <OperationContract()>
    Function GetServiceStatuses() As List(Of ServiceStatus)

    ''' <summary>
    ''' Returns the stored StationMaster records, whereas GetAllStations returns the calculated
    ''' StationInfo objects.
    ''' </summary>
    <OperationContract()>
    Function GetStationList() As List(Of StationMaster)

    ''' <summary>
    ''' Updates Station Data
    ''' </summary>
    ''' <param name="StnMaster">Station instance to update, base on LineNumber</param>
    <OperationContract()>
    Function UpdateStation(StnMaster As StationMaster) As Boolean

    ''' <summary>
    ''' Inserts the updated station information into the database
    ''' </summary>
    ''' <param name="StnMaster">Station instance to insert</param>
    <OperationContract()>
    Function InsertStation(StnMaster As StationMaster) As Boolean


    ''' <summary>
    ''' Removes the station from the database and stops any actions, like heartbeat, etc...
    ''' </summary>
    ''' <param name="LineNumber">Station instance to remove, base on LineNumber</param>
    <OperationContract()>
    Function DeleteStation(LineNumber As String) As Boolean


#Region "AntennaMaster"

    ''' <summary>
    ''' Returns the list of AntennaMaster data
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <OperationContract()>
    Function GetAntennaMasterList(StationName As String) As List(Of AntennaMaster)

    ''' <summary>
    ''' Updates AntennaMaster
    ''' </summary>
    ''' <param name="AntMaster">AntennaMaster instance to update, based on table ID column, which should be unique.</param>
    <OperationContract()>
    Function UpdateAntennaMaster(AntMaster As AntennaMaster) As Boolean

    ''' <summary>
    ''' Inserts the updated AntennaMaster information into the database
    ''' </summary>
    ''' <param name="AntMaster">AntennaMaster instance to insert</param>
    <OperationContract()>
    Function InsertAntennaMaster(AntMaster As AntennaMaster) As Boolean

    ''' <summary>
    ''' Removes the AntennaMaster from the database and stops any actions, like heartbeat, etc...
    ''' </summary>
    ''' <param name="StationName">Station instance to remove, base on StationName</param>
    <OperationContract()>
    Function DeleteAntennaMaster(StationName As String, AntID As Integer) As Boolean


#End Region

End Interface
