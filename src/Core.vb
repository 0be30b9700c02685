Imports System.Runtime.Serialization
Imports System.ServiceModel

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
