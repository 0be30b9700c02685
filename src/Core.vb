Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Xml.Serialization

#Region " Client base "
Public Class CoreClient
    Inherits DuplexClientBase(Of ICoreService)
    Implements ICoreService

#Region " Constructors "

    Public Sub New(ByVal callbackInstance As System.ServiceModel.InstanceContext)
        ' callbackInstance must wrap an ICoreServiceEvents implementation, such as New
        ' InstanceContext(New CoreCallbackHandler()). Calls the service makes back to this client
        ' are dispatched to that object.
        MyBase.New(callbackInstance)
    End Sub

    Public Sub New(ByVal callbackInstance As System.ServiceModel.InstanceContext, _
        ByVal endpointConfigurationName As String)
        ' endpointConfigurationName must match a client endpoint entry for ICoreService in the
        ' application config.
        MyBase.New(callbackInstance, endpointConfigurationName)
    End Sub

    Public Sub New(ByVal callbackInstance As System.ServiceModel.InstanceContext, _
        ByVal endpointConfigurationName As String, _
        ByVal remoteAddress As String)
        ' remoteAddress replaces the address from the named config endpoint, while binding and
        ' behaviors still come from config.
        MyBase.New(callbackInstance, endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(ByVal callbackInstance As System.ServiceModel.InstanceContext, _
        ByVal endpointConfigurationName As String, _
        ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(callbackInstance, endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(ByVal callbackInstance As System.ServiceModel.InstanceContext, _
        ByVal binding As System.ServiceModel.Channels.Binding, _
        ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        ' Needs no config entry, because binding and address are supplied in code.
        MyBase.New(callbackInstance, binding, remoteAddress)
    End Sub

#End Region

#Region " Client Methods "

    ''' <summary>
    ''' The duplex callback handler can only receive calls while this client's channel stays open. A
    ''' faulted channel cannot be reused, so a new client has to be created.
    ''' </summary>
    Public Sub Subscribe() Implements ICoreService.Subscribe
        MyBase.Channel.Subscribe()
    End Sub

    Public Sub Unsubscribe() Implements ICoreService.Unsubscribe
        MyBase.Channel.Unsubscribe()
    End Sub

    Public Function GetVersion() As String Implements ICoreService.GetVersion
        Return MyBase.Channel.GetVersion()
    End Function

    Public Function GetAntennaMaster(ByVal AuthToken As String, ByVal Aisle As String) As AntennaMaster Implements ICoreService.GetAntennaMaster
        Return MyBase.Channel.GetAntennaMaster(AuthToken, Aisle)
    End Function

    ''' <summary>
    ''' AuthToken in the response is the value passed as AuthToken to the other station calls.
    ''' </summary>
    Public Function AuthenticateStation(ByVal ActivationKey As String) As CoreAuthResponse Implements ICoreService.AuthenticateStation
        Return MyBase.Channel.AuthenticateStation(ActivationKey)
    End Function

    Public Function SetStationStatus(ByVal AuthToken As String, ByVal Status As StationStatus) As CoreResponse Implements ICoreService.SetStationStatus
        Return MyBase.Channel.SetStationStatus(AuthToken, Status)
    End Function

    ''' <summary>
    ''' One-way from the caller's view, because no response is returned to confirm the log-off.
    ''' </summary>
    Public Sub StationLogOff(ByVal AuthToken As String) Implements ICoreService.StationLogOff
        MyBase.Channel.StationLogOff(AuthToken)
    End Sub

    Public Function LogObservation(ByVal AuthToken As String, ByVal Obs As Observation) As CoreResponse Implements ICoreService.LogObservation
        Return MyBase.Channel.LogObservation(AuthToken, Obs)
    End Function

    Public Function LogLocation(ByVal AuthToken As String, ByVal Init As ObservationLocation) As CoreResponse Implements ICoreService.LogLocation
        Return MyBase.Channel.LogLocation(AuthToken, Init)
    End Function

    Public Function GetLocations_ByAisleBay(ByVal AuthToken As String, ByVal Warehouse As String, ByVal Aisle As String, ByVal Bay As String) As LocationListResponse Implements ICoreService.GetLocations_ByAisleBay
        Return MyBase.Channel.GetLocations_ByAisleBay(AuthToken, Warehouse, Aisle, Bay)
    End Function

    Public Function GetLocations_ByTID(ByVal AuthToken As String, ByVal TID As String) As LocationListResponse Implements ICoreService.GetLocations_ByTID
        Return MyBase.Channel.GetLocations_ByTID(AuthToken, TID)
    End Function

    Public Function GetLocations_ByEPC(ByVal AuthToken As String, ByVal EPC As String) As LocationListResponse Implements ICoreService.GetLocations_ByEPC
        Return MyBase.Channel.GetLocations_ByEPC(AuthToken, EPC)
    End Function

    Public Function AisleAntennaConfig_GetByAisle(ByVal AuthToken As String, ByVal Aisle As String) As AntennaMaster Implements ICoreService.AisleAntennaConfig_GetByAisle
        Return MyBase.Channel.AisleAntennaConfig_GetByAisle(AuthToken, Aisle)
    End Function

    Public Function t_rfid_hj_to_Galaxy_GetByLP(ByVal AuthToken As String, ByVal LicensePlate As String) As HighjumpToGalaxyTrackResponse Implements ICoreService.t_rfid_hj_to_Galaxy_GetByLP
        Return MyBase.Channel.t_rfid_hj_to_Galaxy_GetByLP(AuthToken, LicensePlate)
    End Function

    Public Function t_rfid_hj_to_Galaxy_GetAll(ByVal AuthToken As String) As HighjumpToGalaxyTrackResponse Implements ICoreService.t_rfid_hj_to_Galaxy_GetAll
        Return MyBase.Channel.t_rfid_hj_to_Galaxy_GetAll(AuthToken)
    End Function

    Public Function t_rfid_hj_to_Galaxy_Update(ByVal AuthToken As String, ByVal HJtoGlxyTrk As HighjumpToGalaxyTrack) As CoreResponse Implements ICoreService.t_rfid_hj_to_Galaxy_Update
        Return MyBase.Channel.t_rfid_hj_to_Galaxy_Update(AuthToken, HJtoGlxyTrk)
    End Function

    Public Function t_rfid_Galaxy_to_HJ_GetByID(ByVal AuthToken As String, ByVal EntryId As Integer) As GalaxyTrackToHighjumpResponse Implements ICoreService.t_rfid_Galaxy_to_HJ_GetByID
        Return MyBase.Channel.t_rfid_Galaxy_to_HJ_GetByID(AuthToken, EntryId)
    End Function

    Public Function t_rfid_Galaxy_to_HJ_GetByLP(ByVal AuthToken As String, ByVal LicensePlate As String) As GalaxyTrackToHighjumpResponse Implements ICoreService.t_rfid_Galaxy_to_HJ_GetByLP
        Return MyBase.Channel.t_rfid_Galaxy_to_HJ_GetByLP(AuthToken, LicensePlate)
    End Function

    Public Function t_rfid_Galaxy_to_HJ_Insert(ByVal AuthToken As String, ByVal GlxyTrkToHiJmp As GalaxyTrackToHighjump) As CoreResponse Implements ICoreService.t_rfid_Galaxy_to_HJ_Insert
        Return MyBase.Channel.t_rfid_Galaxy_to_HJ_Insert(AuthToken, GlxyTrkToHiJmp)
    End Function

    Public Function t_rfid_Galaxy_to_HJ_Update(ByVal AuthToken As String, ByVal GlxyTrkToHiJmp As GalaxyTrackToHighjump) As CoreResponse Implements ICoreService.t_rfid_Galaxy_to_HJ_Update
        Return MyBase.Channel.t_rfid_Galaxy_to_HJ_Update(AuthToken, GlxyTrkToHiJmp)
    End Function

#End Region

End Class
#End Region

#Region " CoreAuthResponse "
''' <summary>
''' Serialized with the data contract serializer, so the base CoreMessage members are written before
''' AuthToken and StationType. The Order values fix the element order inside this class, and a
''' missing AuthToken element makes deserialization fail because it is required.
''' </summary>
<Serializable()> _
<CLSCompliant(False)> _
<System.Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
<DataContract()> _
Public Class CoreAuthResponse
    Inherits CoreMessage

    <DataMember(IsRequired:=True, Order:=0)> _
    Public AuthToken As String

    <DataMember(IsRequired:=False, Order:=2)> _
    Public StationType As String

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Used for failure replies, where ToString reports ErrCode and ErrMsg instead of the token.
    ''' </summary>
    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

    Public Sub New(ByVal AuthToken As String, ByVal Antennas As Integer, _
        ByVal StationType As String, ByVal TampDelay As Integer, _
        ByVal TagMgrTimeOut As Integer, ByVal TagMgrDupTime As Integer)
        MyBase.New()

        Me.AuthToken = AuthToken
        Me.StationType = StationType
    End Sub

    ''' <summary>
    ''' DebuggerDisplay with nq shows this text in the debugger without quotes.
    ''' </summary>
    Public Overrides Function ToString() As String
        If MyBase.IsError Then
            Return String.Format("ErrCode: {0}, ErrMsg: {1}", MyBase.ErrCode, MyBase.ErrMsg)
        Else
            Return String.Format("AuthToken: {0}, StationType: {1}", Me.AuthToken, Me.StationType)
        End If
    End Function

End Class
#End Region

#Region " Callback Handler "
Public Class CoreCallbackHandler
    Implements ICoreServiceEvents

#Region " Implement ICoreServiceEvents "

    Public Sub placeholder() Implements ICoreServiceEvents.placeholder
    End Sub

#End Region

#Region " Implementation Functions "


#End Region
End Class
#End Region

#Region "ServiceContracts"

#Region "ICoreService"

''' <summary>
''' Interface ICoreServiceEvents is the place holder callback contract, as CoreService does not use callbacks
''' </summary>
Public Interface ICoreServiceEvents
    ''' <summary>
    ''' WCF will not open a service whose contract has no operations, so this one-way stub keeps
    ''' the callback contract valid. Being one-way, it needs no reply from the client.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub placeholder()
End Interface

''' <summary>
''' Service Contract for ICoreService is the public facing service, intended for use by station applications.
''' </summary>
<ServiceContract(CallbackContract:=GetType(ICoreServiceEvents))>
Public Interface ICoreService
    ''' <summary>
    ''' GetVersion, AuthenticateStation, Subscribe and Unsubscribe are the only operations in
    ''' this contract that take no AuthToken, so GetVersion can be called before a station has
    ''' authenticated.
    ''' </summary>
    <OperationContract()>
    Function GetVersion() As String

    ''' <summary>
    ''' Returns the data from the AntennaMaster table 
    ''' </summary>
    ''' <param name="AuthToken">To validate Station</param>
    ''' <param name="Aisle">Aisle Number to obtain the data for</param>
    ''' <returns>
    ''' AntennaMaster object containing the data
    ''' </returns>
    <OperationContract()>
    Function GetAntennaMaster(AuthToken As String, Aisle As String) As AntennaMaster

    ''' <summary>
    ''' Authenticates a station with the Core Service, if successful, it returns the AuthToken and Validation hash.
    ''' </summary>
    ''' <param name="ActivationKey">The KEY Value from the t_rfid_StationMaster table</param>
    ''' <returns>AuthResponse</returns>
    <OperationContract()>
    Function AuthenticateStation(ByVal ActivationKey As String) As CoreAuthResponse

    ''' <summary>
    ''' Updates the Status for a specific station, the StationName field is used to identify the Station
    ''' </summary>
    ''' <param name="AuthToken"></param>
    ''' <param name="Status"></param>
    ''' <returns></returns>
    <OperationContract()>
    Function SetStationStatus(ByVal AuthToken As String, ByVal Status As StationStatus) As CoreResponse

    ''' <summary>
    ''' Performs a graceful log off of the station, to be called before a graceful shutdown
    ''' </summary>
    ''' <param name="AuthToken">Padlock (hash) of the key to validate the request.</param>
    <OperationContract()>
    Sub StationLogOff(ByVal AuthToken As String)

    ''' <summary>
    ''' Logs a tag <see cref="Observation"></see> to the database
    ''' </summary>
    ''' <param name="AuthToken">Padlock (hash) of the key to validate the request.</param>
    ''' <param name="Obs"><see cref="Observation"/></param>
    ''' <returns><see cref="CoreResponse"/></returns>
    <OperationContract()>
    Function LogObservation(ByVal AuthToken As String, ByVal Obs As Observation) As CoreResponse

    ''' <summary>
    ''' Logs a tag <see cref="ObservationLocation"></see> to the database
    ''' </summary>
    ''' <param name="AuthToken">Padlock (hash) of the key to validate the request.</param>
    ''' <param name="Init"><see cref="ObservationLocation"/></param>
    ''' <returns><see cref="CoreResponse"/></returns>
    <OperationContract()>
    Function LogLocation(ByVal AuthToken As String, ByVal Init As ObservationLocation) As CoreResponse

    ''' <summary>
    ''' Returns a list of locations based on the Aisle and Bay Numbers
    ''' </summary>
    ''' <param name="AuthToken"></param>
    ''' <param name="Warehouse"></param>
    ''' <param name="Aisle"></param>
    ''' <param name="Bay"></param>
    ''' <returns></returns>
    <OperationContract()>
    Function GetLocations_ByAisleBay(ByVal AuthToken As String, ByVal Warehouse As String, ByVal Aisle As String, ByVal Bay As String) As LocationListResponse

    ''' <summary>
    ''' Returns a list of locations based on the TID (hex) number of the tag in question, only active or unknown assignments will be returned.
    ''' </summary>
    ''' <param name="AuthToken"></param>
    ''' <param name="TID"></param>
    ''' <returns></returns>
    <OperationContract()>
    Function GetLocations_ByTID(ByVal AuthToken As String, ByVal TID As String) As LocationListResponse

    ''' <summary>
    ''' Returns a list of locations based on the EPC number of the tag in question, only active or unknown assignments will be returned.
    ''' </summary>
    ''' <param name="AuthToken"></param>
    ''' <param name="EPC"></param>
    ''' <returns></returns>
    <OperationContract()>
    Function GetLocations_ByEPC(ByVal AuthToken As String, ByVal EPC As String) As LocationListResponse


#Region "rfid high jump to Galaxy Track"

    ''' <summary>
    ''' This group has no Insert operation, unlike the Galaxy_to_HJ group below, so this
    ''' contract only lets a client read or update these records.
    ''' </summary>
    <OperationContract()>
    Function t_rfid_hj_to_Galaxy_GetByLP(ByVal AuthToken As String, ByVal LicensePlate As String) As HighjumpToGalaxyTrackResponse

    ''' <summary>
    ''' GetAll takes no filter and returns the same response type as GetByLP, so both results
    ''' are read the same way.
    ''' </summary>
    <OperationContract()>
    Function t_rfid_hj_to_Galaxy_GetAll(ByVal AuthToken As String) As HighjumpToGalaxyTrackResponse


    <OperationContract()>
    Function t_rfid_hj_to_Galaxy_Update(ByVal AuthToken As String, ByVal HJtoGlxyTrk As HighjumpToGalaxyTrack) As CoreResponse


#End Region

#Region "rfid Galaxy track to high jump"

    ''' <summary>
    ''' Entries in this direction can be fetched by the integer EntryId as well as by licence
    ''' plate.
    ''' </summary>
    <OperationContract()>
    Function t_rfid_Galaxy_to_HJ_GetByID(ByVal AuthToken As String, ByVal EntryId As Integer) As GalaxyTrackToHighjumpResponse


    <OperationContract()>
    Function t_rfid_Galaxy_to_HJ_GetByLP(ByVal AuthToken As String, ByVal LicensePlate As String) As GalaxyTrackToHighjumpResponse


    ''' <summary>
    ''' Insert and Update both send the whole GalaxyTrackToHighjump record and report the
    ''' outcome through a CoreResponse.
    ''' </summary>
    <OperationContract()>
    Function t_rfid_Galaxy_to_HJ_Insert(ByVal AuthToken As String, ByVal GlxyTrkToHiJmp As GalaxyTrackToHighjump) As CoreResponse


    <OperationContract()>
    Function t_rfid_Galaxy_to_HJ_Update(ByVal AuthToken As String, ByVal GlxyTrkToHiJmp As GalaxyTrackToHighjump) As CoreResponse


#End Region


    ''' <summary>
    ''' Takes the same arguments and returns the same AntennaMaster type as GetAntennaMaster. It
    ''' exists only on this contract, not on ICoreServiceEmbedded.
    ''' </summary>
    <OperationContract()>
    Function AisleAntennaConfig_GetByAisle(ByVal AuthToken As String, ByVal Aisle As String) As AntennaMaster

    ''' <summary>
    ''' ICoreServiceEvents declares only placeholder, so a subscription through this contract
    ''' can receive no other callback. Subscribe and Unsubscribe carry no AuthToken.
    ''' </summary>
    <OperationContract()>
    Sub Subscribe()

    <OperationContract()>
    Sub Unsubscribe()
End Interface

#End Region

#Region "ICoreServiceEmbedded"

''' <summary>
''' Service Contract for ICoreServiceEmbedded is the public facing service, intended for embedded/devices.
''' </summary>
<ServiceContract()>
Public Interface ICoreServiceEmbedded
    ''' <summary>
    ''' This contract declares no callback contract, so it can be exposed on bindings without
    ''' duplex support. It repeats the ICoreService operations except
    ''' AisleAntennaConfig_GetByAisle, Subscribe and Unsubscribe. The two interfaces are
    ''' separate contracts, so a signature change made in one must be copied to the other by
    ''' hand.
    ''' </summary>
    <OperationContract()>
    Function GetVersion() As String

    ''' <summary>
    ''' Parameters without ByVal are still passed ByVal, so this signature matches the one in
    ''' ICoreService.
    ''' </summary>
    <OperationContract()>
    Function GetAntennaMaster(AuthToken As String, Aisle As String) As AntennaMaster

    ''' <summary>
    ''' Authenticates a station with the Core Service, if successful, it returns the AuthToken and Validation hash.
    ''' </summary>
    ''' <param name="ActivationKey">The KEY Value from the t_rfid_StationMaster table</param>
    ''' <returns>AuthResponse</returns>
    <OperationContract()>
    Function AuthenticateStation(ByVal ActivationKey As String) As CoreAuthResponse

    ''' <summary>
    ''' Updates the Status for a specific station, the StationName field is used to identify the Station
    ''' </summary>
    ''' <param name="AuthToken"></param>
    ''' <param name="Status"></param>
    ''' <returns></returns>
    <OperationContract()>
    Function SetStationStatus(ByVal AuthToken As String, ByVal Status As StationStatus) As CoreResponse

    ''' <summary>
    ''' Performs a graceful log off of the station, to be called before a graceful shutdown
    ''' </summary>
    ''' <param name="AuthToken">Padlock (hash) of the key to validate the request.</param>
    <OperationContract()>
    Sub StationLogOff(ByVal AuthToken As String)

    ''' <summary>
    ''' Logs a tag <see cref="Observation"></see> to the database
    ''' </summary>
    ''' <param name="AuthToken">Padlock (hash) of the key to validate the request.</param>
    ''' <param name="Obs"><see cref="Observation"/></param>
    ''' <returns><see cref="CoreResponse"/></returns>
    <OperationContract()>
    Function LogObservation(ByVal AuthToken As String, ByVal Obs As Observation) As CoreResponse

    ''' <summary>
    ''' Logs a tag <see cref="ObservationLocation"></see> to the database
    ''' </summary>
    ''' <param name="AuthToken">Padlock (hash) of the key to validate the request.</param>
    ''' <param name="Init"><see cref="ObservationLocation"/></param>
    ''' <returns><see cref="CoreResponse"/></returns>
    <OperationContract()>
    Function LogLocation(ByVal AuthToken As String, ByVal Init As ObservationLocation) As CoreResponse

    ''' <summary>
    ''' Returns a list of locations based on the Aisle and Bay Numbers
    ''' </summary>
    ''' <param name="AuthToken"></param>
    ''' <param name="Warehouse"></param>
    ''' <param name="Aisle"></param>
    ''' <param name="Bay"></param>
    ''' <returns></returns>
    <OperationContract()>
    Function GetLocations_ByAisleBay(ByVal AuthToken As String, ByVal Warehouse As String, ByVal Aisle As String, ByVal Bay As String) As LocationListResponse

    ''' <summary>
    ''' Returns a list of locations based on the TID (hex) number of the tag in question, only active or unknown assignments will be returned.
    ''' </summary>
    ''' <param name="AuthToken"></param>
    ''' <param name="TID"></param>
    ''' <returns></returns>
    <OperationContract()>
    Function GetLocations_ByTID(ByVal AuthToken As String, ByVal TID As String) As LocationListResponse

    ''' <summary>
    ''' Returns a list of locations based on the EPC number of the tag in question, only active or unknown assignments will be returned.
    ''' </summary>
    ''' <param name="AuthToken"></param>
    ''' <param name="EPC"></param>
    ''' <returns></returns>
    <OperationContract()>
    Function GetLocations_ByEPC(ByVal AuthToken As String, ByVal EPC As String) As LocationListResponse

#Region "rfid high jump to Galaxy Track"

    ''' <summary>
    ''' This group and the one below must keep the same signatures as the matching operations in
    ''' ICoreService.
    ''' </summary>
    <OperationContract()>
    Function t_rfid_hj_to_Galaxy_GetByLP(ByVal AuthToken As String, ByVal LicensePlate As String) As HighjumpToGalaxyTrackResponse

    <OperationContract()>
    Function t_rfid_hj_to_Galaxy_GetAll(ByVal AuthToken As String) As HighjumpToGalaxyTrackResponse


    <OperationContract()>
    Function t_rfid_hj_to_Galaxy_Update(ByVal AuthToken As String, ByVal HJtoGlxyTrk As HighjumpToGalaxyTrack) As CoreResponse


#End Region

#Region "rfid Galaxy track to high jump"

    <OperationContract()>
    Function t_rfid_Galaxy_to_HJ_GetByID(ByVal AuthToken As String, ByVal EntryId As Integer) As GalaxyTrackToHighjumpResponse


    <OperationContract()>
    Function t_rfid_Galaxy_to_HJ_GetByLP(ByVal AuthToken As String, ByVal LicensePlate As String) As GalaxyTrackToHighjumpResponse


    <OperationContract()>
    Function t_rfid_Galaxy_to_HJ_Insert(ByVal AuthToken As String, ByVal GlxyTrkToHiJmp As GalaxyTrackToHighjump) As CoreResponse


    <OperationContract()>
    Function t_rfid_Galaxy_to_HJ_Update(ByVal AuthToken As String, ByVal GlxyTrkToHiJmp As GalaxyTrackToHighjump) As CoreResponse


#End Region

End Interface

#End Region

#End Region

#Region "Enums"

''' <summary>
''' Enum members travel by name with both the DataContractSerializer and the XmlSerializer, so
''' renaming one breaks existing clients. The numbers are explicit, so reordering or inserting
''' members does not renumber the others.
''' </summary>
<Serializable, XmlType(TypeName:="ErrorCode")>
Public Enum ErrorCode As Integer
    ''' <summary>
    ''' Zero is the default of any ErrorCode field that is never set, so an unset code reads as
    ''' Success.
    ''' </summary>
    Success = 0
    NotAuthorized = 1
    InvalidActivationKey = 2
    InvalidStationNumber = 3
    DatabaseError = 4
    NotFound = 5
    ItemDoesNotExist = 6 ' client side error
    RecordExists = 7 ' client side error
    LoadAlreadyOpened = 8
    MultipleLocationsRecords = 9
    LoadAlreadyCompleted = 10
    LoadDoesNotExist = 11
    SerialNumberNotInShipment = 12
    ServerFault = 13
    NoResponse = 14
    BaseNotAuthorized = 15
    ''' <summary>
    ''' Unknown is 255 (&amp;HFF), which leaves 16 to 254 free for new codes.
    ''' </summary>
    Unknown = &HFF
End Enum

#End Region


#Region "AntennaMaster"

''' <summary>
''' Members are written in Order sequence after the members of CoreMessage. The
''' DataContractSerializer expects that sequence when reading, and elements that arrive out of
''' sequence are not read into their members, so existing Order values must not change. The
''' debugger shows ToString() without quotes.
''' </summary>
<Serializable, DataContract, DebuggerDisplay("{ToString(),nq}"), CLSCompliant(False)>
Public Class AntennaMaster
    Inherits CoreMessage

    <DataMember(Order:=0)>
    Public Aisle As String
    <DataMember(Order:=1)>
    Public AntennaConfig As String
    ''' <summary>
    ''' DateTime is not nullable, so when the value is absent it reads as DateTime.MinValue
    ''' rather than Nothing.
    ''' </summary>
    <DataMember(Order:=2)>
    Public AisleACLastUpdate As DateTime
    ''' <summary>
    ''' The 36 antenna members follow a fixed layout: Order = 3 + (Reader - 1) * 12 + (Ant - 1)
    ''' * 3 for Enabled, plus 1 for Pwr and plus 2 for Sens. For example, Reader2Ant3Enabled is
    ''' 3 + 12 + 6 = 21 and Reader2Ant3Sens is 23.
    ''' </summary>
    <DataMember(Order:=3)>
    Public Reader1Ant1Enabled As Boolean
    <DataMember(Order:=4)>
    Public Reader1Ant1Pwr As Double
    <DataMember(Order:=5)>
    Public Reader1Ant1Sens As Integer
    <DataMember(Order:=6)>
    Public Reader1Ant2Enabled As Boolean
    <DataMember(Order:=7)>
    Public Reader1Ant2Pwr As Double
    <DataMember(Order:=8)>
    Public Reader1Ant2Sens As Integer
    <DataMember(Order:=9)>
    Public Reader1Ant3Enabled As Boolean
    <DataMember(Order:=10)>
    Public Reader1Ant3Pwr As Double
    <DataMember(Order:=11)>
    Public Reader1Ant3Sens As Integer
    <DataMember(Order:=12)>
    Public Reader1Ant4Enabled As Boolean
    <DataMember(Order:=13)>
    Public Reader1Ant4Pwr As Double
    <DataMember(Order:=14)>
    Public Reader1Ant4Sens As Integer
    <DataMember(Order:=15)>
    Public Reader2Ant1Enabled As Boolean
    <DataMember(Order:=16)>
    Public Reader2Ant1Pwr As Double
    <DataMember(Order:=17)>
    Public Reader2Ant1Sens As Integer
    <DataMember(Order:=18)>
    Public Reader2Ant2Enabled As Boolean
    <DataMember(Order:=19)>
    Public Reader2Ant2Pwr As Double
    <DataMember(Order:=20)>
    Public Reader2Ant2Sens As Integer
    <DataMember(Order:=21)>
    Public Reader2Ant3Enabled As Boolean
    <DataMember(Order:=22)>
    Public Reader2Ant3Pwr As Double
    <DataMember(Order:=23)>
    Public Reader2Ant3Sens As Integer
    <DataMember(Order:=24)>
    Public Reader2Ant4Enabled As Boolean
    <DataMember(Order:=25)>
    Public Reader2Ant4Pwr As Double
    <DataMember(Order:=26)>
    Public Reader2Ant4Sens As Integer
    <DataMember(Order:=27)>
    Public Reader3Ant1Enabled As Boolean
    <DataMember(Order:=28)>
    Public Reader3Ant1Pwr As Double
    <DataMember(Order:=29)>
    Public Reader3Ant1Sens As Integer
    <DataMember(Order:=30)>
    Public Reader3Ant2Enabled As Boolean
    <DataMember(Order:=31)>
    Public Reader3Ant2Pwr As Double
    <DataMember(Order:=32)>
    Public Reader3Ant2Sens As Integer
    <DataMember(Order:=33)>
    Public Reader3Ant3Enabled As Boolean
    <DataMember(Order:=34)>
    Public Reader3Ant3Pwr As Double
    <DataMember(Order:=35)>
    Public Reader3Ant3Sens As Integer
    <DataMember(Order:=36)>
    Public Reader3Ant4Enabled As Boolean
    <DataMember(Order:=37)>
    Public Reader3Ant4Pwr As Double
    ''' <summary>
    ''' Reader3Ant4Sens takes the last Order, 38, so a new member should use 39 or higher to
    ''' keep existing positions.
    ''' </summary>
    <DataMember(Order:=38)>
    Public Reader3Ant4Sens As Integer

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

End Class

#End Region
