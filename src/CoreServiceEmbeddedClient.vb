''' <summary>
''' Gives callers a typed proxy for the embedded core service contract. Each operation forwards its
''' arguments unchanged to the WCF channel that ClientBase creates, and returns the service's reply
''' as is. The constructors only choose how the endpoint is found: from configuration by name,
''' optionally with an address override, or from an explicit binding and address. Any state lives in
''' ClientBase, which opens the channel on the first call if it is not already open; a faulted
''' channel cannot be reused, so a new instance is needed.
''' </summary>
<System.Diagnostics.DebuggerStepThrough(), _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")> _
Public Class CoreServiceEmbeddedClient
    Inherits System.ServiceModel.ClientBase(Of RenleTro.GalaxyTrack.Pridanor.Core.ICoreServiceEmbedded)
    Implements RenleTro.GalaxyTrack.Pridanor.Core.ICoreServiceEmbedded

    ''' <summary>
    ''' Picks the client endpoint for this contract from the application configuration.
    ''' </summary>
    Public Sub New()
        MyBase.New
    End Sub

    Public Sub New(ByVal endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub

    ''' <summary>
    ''' The string address replaces the address in the named configuration entry, while the binding
    ''' and behaviours still come from that entry.
    ''' </summary>
    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub

    ''' <summary>
    ''' Builds the channel with no configuration entry at all, so the binding and address passed
    ''' here must be complete.
    ''' </summary>
    Public Sub New(ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub

    ''' <summary>
    ''' Takes no token, so it can be called before AuthenticateStation has been used.
    ''' </summary>
    Public Function GetVersion() As String Implements RenleTro.GalaxyTrack.Pridanor.Core.ICoreServiceEmbedded.GetVersion
        Return MyBase.Channel.GetVersion
    End Function

    Public Function GetAntennaMaster(ByVal AuthToken As String, ByVal Aisle As String) As RenleTro.GalaxyTrack.Pridanor.Core.AntennaMaster Implements RenleTro.GalaxyTrack.Pridanor.Core.ICoreServiceEmbedded.GetAntennaMaster
        Return MyBase.Channel.GetAntennaMaster(AuthToken, Aisle)
    End Function

    ''' <summary>
    ''' Apart from GetVersion, this is the only operation here without an AuthToken; every other
    ''' call passes the token as its first argument.
    ''' </summary>
    Public Function AuthenticateStation(ByVal ActivationKey As String) As RenleTro.GalaxyTrack.Pridanor.Core.CoreAuthResponse Implements RenleTro.GalaxyTrack.Pridanor.Core.ICoreServiceEmbedded.AuthenticateStation
        Return MyBase.Channel.AuthenticateStation(ActivationKey)
    End Function

    ''' <summary>
    ''' Returns nothing, so a failure can reach the caller only as an exception from the channel,
    ''' not as an error code in a reply.
    ''' </summary>
    Public Sub StationLogOff(ByVal AuthToken As String) Implements RenleTro.GalaxyTrack.Pridanor.Core.ICoreServiceEmbedded.StationLogOff
        MyBase.Channel.StationLogOff(AuthToken)
    End Sub

    Public Function LogObservation(ByVal AuthToken As String, ByVal Obs As RenleTro.GalaxyTrack.Pridanor.Core.Observation) As RenleTro.GalaxyTrack.Pridanor.Core.CoreResponse Implements RenleTro.GalaxyTrack.Pridanor.Core.ICoreServiceEmbedded.LogObservation
        Return MyBase.Channel.LogObservation(AuthToken, Obs)
    End Function

    ''' <summary>
    ''' Init is the ObservationLocation being recorded; like LogObservation, it answers with a
    ''' CoreResponse rather than the stored record.
    ''' </summary>
    Public Function LogLocation(ByVal AuthToken As String, ByVal Init As RenleTro.GalaxyTrack.Pridanor.Core.ObservationLocation) As RenleTro.GalaxyTrack.Pridanor.Core.CoreResponse Implements RenleTro.GalaxyTrack.Pridanor.Core.ICoreServiceEmbedded.LogLocation
        Return MyBase.Channel.LogLocation(AuthToken, Init)
    End Function

    ''' <summary>
    ''' The TID and EPC lookups share the LocationListResponse reply type, so one piece of caller
    ''' code can handle both.
    ''' </summary>
    Public Function GetLocations_ByTID(ByVal AuthToken As String, ByVal TID As String) As RenleTro.GalaxyTrack.Pridanor.Core.LocationListResponse Implements RenleTro.GalaxyTrack.Pridanor.Core.ICoreServiceEmbedded.GetLocations_ByTID
        Return MyBase.Channel.GetLocations_ByTID(AuthToken, TID)
    End Function

    Public Function GetLocations_ByEPC(ByVal AuthToken As String, ByVal EPC As String) As RenleTro.GalaxyTrack.Pridanor.Core.LocationListResponse Implements RenleTro.GalaxyTrack.Pridanor.Core.ICoreServiceEmbedded.GetLocations_ByEPC
        Return MyBase.Channel.GetLocations_ByEPC(AuthToken, EPC)
    End Function

    Public Function t_rfid_hj_to_Galaxy_GetByLP(ByVal AuthToken As String, ByVal LicensePlate As String) As RenleTro.GalaxyTrack.Pridanor.Core.HighjumpToGalaxyTrackResponse Implements RenleTro.GalaxyTrack.Pridanor.Core.ICoreServiceEmbedded.t_rfid_hj_to_Galaxy_GetByLP
        Return MyBase.Channel.t_rfid_hj_to_Galaxy_GetByLP(AuthToken, LicensePlate)
    End Function

    ''' <summary>
    ''' Takes only the token, with no filter, unlike the GetByLP variant above.
    ''' </summary>
    Public Function t_rfid_hj_to_Galaxy_GetAll(ByVal AuthToken As String) As RenleTro.GalaxyTrack.Pridanor.Core.HighjumpToGalaxyTrackResponse Implements RenleTro.GalaxyTrack.Pridanor.Core.ICoreServiceEmbedded.t_rfid_hj_to_Galaxy_GetAll
        Return MyBase.Channel.t_rfid_hj_to_Galaxy_GetAll(AuthToken)
    End Function

    Public Function t_rfid_hj_to_Galaxy_Update(ByVal AuthToken As String, ByVal HJtoGlxyTrk As RenleTro.GalaxyTrack.Pridanor.Core.HighjumpToGalaxyTrack) As RenleTro.GalaxyTrack.Pridanor.Core.CoreResponse Implements RenleTro.GalaxyTrack.Pridanor.Core.ICoreServiceEmbedded.t_rfid_hj_to_Galaxy_Update
        Return MyBase.Channel.t_rfid_hj_to_Galaxy_Update(AuthToken, HJtoGlxyTrk)
    End Function

    ''' <summary>
    ''' Looks up by an integer id, whereas the GetByLP variant uses a string licence plate. Both
    ''' answer with a GalaxyTrackToHighjumpResponse, whose NumberOfHJ_To_GlxyTrk returns 0 when its
    ''' list is Nothing.
    ''' </summary>
    Public Function t_rfid_Galaxy_to_HJ_GetByID(ByVal AuthToken As String, ByVal EntryId As Integer) As RenleTro.GalaxyTrack.Pridanor.Core.GalaxyTrackToHighjumpResponse Implements RenleTro.GalaxyTrack.Pridanor.Core.ICoreServiceEmbedded.t_rfid_Galaxy_to_HJ_GetByID
        Return MyBase.Channel.t_rfid_Galaxy_to_HJ_GetByID(AuthToken, EntryId)
    End Function

    Public Function t_rfid_Galaxy_to_HJ_GetByLP(ByVal AuthToken As String, ByVal LicensePlate As String) As RenleTro.GalaxyTrack.Pridanor.Core.GalaxyTrackToHighjumpResponse Implements RenleTro.GalaxyTrack.Pridanor.Core.ICoreServiceEmbedded.t_rfid_Galaxy_to_HJ_GetByLP
        Return MyBase.Channel.t_rfid_Galaxy_to_HJ_GetByLP(AuthToken, LicensePlate)
    End Function

    ''' <summary>
    ''' Insert and Update take the same GalaxyTrackToHighjump payload type and return the same
    ''' CoreResponse, so only the operation chosen tells them apart on the wire.
    ''' </summary>
    Public Function t_rfid_Galaxy_to_HJ_Insert(ByVal AuthToken As String, ByVal GlxyTrkToHiJmp As RenleTro.GalaxyTrack.Pridanor.Core.GalaxyTrackToHighjump) As RenleTro.GalaxyTrack.Pridanor.Core.CoreResponse Implements RenleTro.GalaxyTrack.Pridanor.Core.ICoreServiceEmbedded.t_rfid_Galaxy_to_HJ_Insert
        Return MyBase.Channel.t_rfid_Galaxy_to_HJ_Insert(AuthToken, GlxyTrkToHiJmp)
    End Function

    Public Function t_rfid_Galaxy_to_HJ_Update(ByVal AuthToken As String, ByVal GlxyTrkToHiJmp As RenleTro.GalaxyTrack.Pridanor.Core.GalaxyTrackToHighjump) As RenleTro.GalaxyTrack.Pridanor.Core.CoreResponse Implements RenleTro.GalaxyTrack.Pridanor.Core.ICoreServiceEmbedded.t_rfid_Galaxy_to_HJ_Update
        Return MyBase.Channel.t_rfid_Galaxy_to_HJ_Update(AuthToken, GlxyTrkToHiJmp)
    End Function

    Public Function SetStationStatus(ByVal AuthToken As String, ByVal Status As RenleTro.GalaxyTrack.Pridanor.Core.StationStatus) As RenleTro.GalaxyTrack.Pridanor.Core.CoreResponse Implements RenleTro.GalaxyTrack.Pridanor.Core.ICoreServiceEmbedded.SetStationStatus
        Return MyBase.Channel.SetStationStatus(AuthToken, Status)
    End Function

    ''' <summary>
    ''' After the token, the arguments are positional: warehouse, then aisle, then bay. Swapping
    ''' these three strings still compiles but queries a different location.
    ''' </summary>
    Public Function GetLocations_ByAisleBay(ByVal AuthToken As String, ByVal Warehouse As String, ByVal Aisle As String, ByVal Bay As String) As RenleTro.GalaxyTrack.Pridanor.Core.LocationListResponse Implements RenleTro.GalaxyTrack.Pridanor.Core.ICoreServiceEmbedded.GetLocations_ByAisleBay
        Return MyBase.Channel.GetLocations_ByAisleBay(AuthToken, Warehouse, Aisle, Bay)
    End Function

End Class
