' Stand-in for the Core service, which this repository doesn't hold: one service object for
' ICoreService, ICoreServiceEmbedded and ICoreUIService, its tables kept in memory and loaded
' from a data file (CoreData.txt), its endpoints and bindings read from the program's App.config.
Imports System.IO
Imports System.ServiceModel

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public Class CoreService
    Implements ICoreService, ICoreServiceEmbedded, ICoreUIService

    Public ReadOnly Stations As New List(Of StationInfo)
    ''' <summary>
    ''' The antenna configurations, keyed by Aisle.
    ''' </summary>
    Public ReadOnly Antennas As New List(Of AntennaMaster)
    Public ReadOnly Locations As New List(Of Location)
    Public ReadOnly HJToGalaxy As New List(Of HighjumpToGalaxyTrack)
    Public ReadOnly GalaxyToHJ As New List(Of GalaxyTrackToHighjump)
    ''' <summary>
    ''' The observations and locations logged, one line each, as printed.
    ''' </summary>
    Public ReadOnly Log As New List(Of String)
    ''' <summary>
    ''' The callback channels of the subscribers, by session.
    ''' </summary>
    Public ReadOnly StationSubscribers As New Dictionary(Of String, ICoreServiceEvents)
    Public ReadOnly UISubscribers As New Dictionary(Of String, ICoreUIServiceEvents)
    Public Host As ServiceHost

    Public Sub New(DataFile As String)
        For Each Line As String In File.ReadAllLines(DataFile)
            Dim Field As String() = Line.Split("|"c)
            Select Case Field(0)
                Case "Station"
                    Stations.Add(New StationInfo(New StationMaster(Field(1), Field(2), Field(3)) With {.ActivationKey = Field(4)}, New StationStatus()))
                Case "Antenna"
                    Antennas.Add(New AntennaMaster With {.Aisle = Field(1), .AntennaConfig = Field(2), .AisleACLastUpdate = DateTime.Now,
                                 .Reader1Ant1Enabled = CBool(Field(3)), .Reader1Ant1Pwr = Val(Field(4)), .Reader1Ant1Sens = CInt(Field(5))})
                Case "Location"
                    Locations.Add(New Location(CInt(Field(1)), Field(2), Field(3), Field(4), Field(5), Field(6), Field(7), DateTime.Now))
                Case "HJ"
                    HJToGalaxy.Add(New HighjumpToGalaxyTrack With {.entry_id = CInt(Field(1)), .Record_Create_Date = DateTime.Now, .Processed = "N", .Type = Field(2),
                                   .Wh_Id = Field(3), .Hu_Id = Field(4), .Location_Id = Field(5), .Item_Number = Field(6), .Lot_Number = Field(7), .Tag_Id = Field(8)})
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Hosts this object on the endpoints that the program's App.config names for it.
    ''' </summary>
    Public Sub Open()
        Host = New ServiceHost(Me)
        Host.Open()
    End Sub

#Region " Bookkeeping "

    ''' <summary>
    ''' The station that AuthToken was given to, or Nothing; Reply is new, and NotAuthorized then.
    ''' </summary>
    Private Function Station(Of T As {CoreMessage, New})(AuthToken As String, ByRef Reply As T) As StationInfo
        Reply = New T
        Dim Info As StationInfo = Stations.Find(Function(s) AuthToken IsNot Nothing AndAlso s.StnMaster.AuthToken = AuthToken)
        If Info Is Nothing Then Reply.SetError(ErrorCode.NotAuthorized, "Unknown AuthToken")
        Return Info
    End Function

    Private Function StationByName(Name As String) As StationInfo
        Return Stations.Find(Function(s) s.Name = Name)
    End Function

    Private Sub AddToLog(Info As StationInfo, Transaction As String, Entry As Object)
        Info.LogTransaction(Transaction)
        Dim Line As String = String.Format("{0} {1}: {2}", Info.Name, Transaction, Entry)
        Console.WriteLine(Line)
        SyncLock Log
            Log.Add(Line)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Sends to every UI subscriber, dropping those that can't be reached.
    ''' </summary>
    Private Sub NotifyUI(Notify As Action(Of ICoreUIServiceEvents))
        For Each Subscriber As KeyValuePair(Of String, ICoreUIServiceEvents) In UISubscribers.ToArray()
            Try
                Notify(Subscriber.Value)
            Catch ex As Exception
                UISubscribers.Remove(Subscriber.Key)
            End Try
        Next
    End Sub

    Private Sub NotifyStationChanged(EventType As StationEventType, Info As StationInfo)
        NotifyUI(Sub(Subscriber) Subscriber.StationChanged(EventType, Info))
    End Sub

    Private Shared Function LocationReply(Found As List(Of Location)) As LocationListResponse
        If Found.Count = 0 Then Return New LocationListResponse(ErrorCode.NotFound, "No location found")
        Return New LocationListResponse(Found) With {.LocationCnt = Found.Count}
    End Function

    ''' <summary>
    ''' By TID and by EPC, only active or unknown assignments are given.
    ''' </summary>
    Private Function AssignedLocations(Match As Predicate(Of Location)) As LocationListResponse
        Return LocationReply(Locations.FindAll(Function(l) Match(l) AndAlso (l.Status = "Active" OrElse l.Status = "Unknown")))
    End Function

#End Region

#Region " ICoreService, ICoreServiceEmbedded "

    Public Function GetVersion() As String Implements ICoreService.GetVersion, ICoreServiceEmbedded.GetVersion, ICoreUIService.GetVersion
        Return GetType(CoreService).Assembly.GetName().Version.ToString()
    End Function

    Public Function AuthenticateStation(ActivationKey As String) As CoreAuthResponse Implements ICoreService.AuthenticateStation, ICoreServiceEmbedded.AuthenticateStation
        Dim Info As StationInfo = Stations.Find(Function(s) s.StnMaster.ActivationKey = ActivationKey)
        If Info Is Nothing Then Return New CoreAuthResponse(ErrorCode.InvalidActivationKey, "Unknown activation key")
        Info.StnMaster.AuthToken = Guid.NewGuid().ToString("N")
        Info.StnMaster.AuthTimestamp = DateTime.Now
        Info.StationLoggedOn()
        NotifyStationChanged(StationEventType.ConnectionStatusChanged, Info)
        Return New CoreAuthResponse With {.AuthToken = Info.StnMaster.AuthToken}
    End Function

    Public Function SetStationStatus(AuthToken As String, Status As StationStatus) As CoreResponse Implements ICoreService.SetStationStatus, ICoreServiceEmbedded.SetStationStatus
        Dim Reply As CoreResponse = Nothing
        Dim Info As StationInfo = Station(AuthToken, Reply)
        If Info IsNot Nothing Then
            ' Whether the station is online is this service's own bookkeeping.
            Info.StnStatus.UpTime = Status.UpTime
            Info.StnStatus.IsEnabled = Status.IsEnabled
            Info.StnStatus.IsRunning = Status.IsRunning
            Info.LogTransaction("SetStationStatus")
            NotifyStationChanged(StationEventType.StatusChanged, Info)
        End If
        Return Reply
    End Function

    Public Sub StationLogOff(AuthToken As String) Implements ICoreService.StationLogOff, ICoreServiceEmbedded.StationLogOff
        Dim Info As StationInfo = Station(AuthToken, New CoreResponse)
        If Info Is Nothing Then Return
        Info.StnMaster.AuthToken = Nothing
        Info.StationLoggedOff()
        NotifyStationChanged(StationEventType.ConnectionStatusChanged, Info)
    End Sub

    ''' <summary>
    ''' An observation whose EPC data isn't a tag is refused.
    ''' </summary>
    Public Function LogObservation(AuthToken As String, Obs As Observation) As CoreResponse Implements ICoreService.LogObservation, ICoreServiceEmbedded.LogObservation
        Dim Reply As CoreResponse = Nothing
        Dim Info As StationInfo = Station(AuthToken, Reply)
        If Info Is Nothing Then Return Reply
        If Obs.TagId Is Nothing Then Return New CoreResponse(ErrorCode.ItemDoesNotExist, "No tag in the observation")
        AddToLog(Info, "LogObservation", Obs)
        Return Reply
    End Function

    Public Function LogLocation(AuthToken As String, Init As ObservationLocation) As CoreResponse Implements ICoreService.LogLocation, ICoreServiceEmbedded.LogLocation
        Dim Reply As CoreResponse = Nothing
        Dim Info As StationInfo = Station(AuthToken, Reply)
        If Info IsNot Nothing Then AddToLog(Info, "LogLocation", Init)
        Return Reply
    End Function

    Public Function GetLocations_ByAisleBay(AuthToken As String, Warehouse As String, Aisle As String, Bay As String) As LocationListResponse Implements ICoreService.GetLocations_ByAisleBay, ICoreServiceEmbedded.GetLocations_ByAisleBay
        Dim Reply As LocationListResponse = Nothing
        If Station(AuthToken, Reply) Is Nothing Then Return Reply
        Return LocationReply(Locations.FindAll(Function(l) l.Warehouse = Warehouse AndAlso l.Aisle = Aisle AndAlso l.Bay = Bay))
    End Function

    Public Function GetLocations_ByTID(AuthToken As String, TID As String) As LocationListResponse Implements ICoreService.GetLocations_ByTID, ICoreServiceEmbedded.GetLocations_ByTID
        Dim Reply As LocationListResponse = Nothing
        If Station(AuthToken, Reply) Is Nothing Then Return Reply
        Return AssignedLocations(Function(l) l.RFIDTID = TID)
    End Function

    Public Function GetLocations_ByEPC(AuthToken As String, EPC As String) As LocationListResponse Implements ICoreService.GetLocations_ByEPC, ICoreServiceEmbedded.GetLocations_ByEPC
        Dim Reply As LocationListResponse = Nothing
        If Station(AuthToken, Reply) Is Nothing Then Return Reply
        Return AssignedLocations(Function(l) l.RFIDEPC = EPC)
    End Function

    Public Function GetAntennaMaster(AuthToken As String, Aisle As String) As AntennaMaster Implements ICoreService.GetAntennaMaster, ICoreServiceEmbedded.GetAntennaMaster, ICoreService.AisleAntennaConfig_GetByAisle
        Dim Reply As AntennaMaster = Nothing
        If Station(AuthToken, Reply) Is Nothing Then Return Reply
        Return If(Antennas.Find(Function(a) a.Aisle = Aisle), New AntennaMaster(ErrorCode.NotFound, "No antenna configuration for aisle " & Aisle))
    End Function

    Public Function t_rfid_hj_to_Galaxy_GetByLP(AuthToken As String, LicensePlate As String) As HighjumpToGalaxyTrackResponse Implements ICoreService.t_rfid_hj_to_Galaxy_GetByLP, ICoreServiceEmbedded.t_rfid_hj_to_Galaxy_GetByLP
        Dim Reply As HighjumpToGalaxyTrackResponse = Nothing
        If Station(AuthToken, Reply) Is Nothing Then Return Reply
        Reply = New HighjumpToGalaxyTrackResponse(HJToGalaxy.FindAll(Function(r) r.Hu_Id = LicensePlate))
        If Reply.NumberOfHJ_To_GlxyTrk = 0 Then Reply.SetError(ErrorCode.NotFound, "No entry for licence plate " & LicensePlate)
        Reply.HJ_To_GlsyTrkCnt = Reply.NumberOfHJ_To_GlxyTrk
        Return Reply
    End Function

    Public Function t_rfid_hj_to_Galaxy_GetAll(AuthToken As String) As HighjumpToGalaxyTrackResponse Implements ICoreService.t_rfid_hj_to_Galaxy_GetAll, ICoreServiceEmbedded.t_rfid_hj_to_Galaxy_GetAll
        Dim Reply As HighjumpToGalaxyTrackResponse = Nothing
        If Station(AuthToken, Reply) Is Nothing Then Return Reply
        Return New HighjumpToGalaxyTrackResponse(HJToGalaxy) With {.HJ_To_GlsyTrkCnt = HJToGalaxy.Count}
    End Function

    Public Function t_rfid_hj_to_Galaxy_Update(AuthToken As String, HJtoGlxyTrk As HighjumpToGalaxyTrack) As CoreResponse Implements ICoreService.t_rfid_hj_to_Galaxy_Update, ICoreServiceEmbedded.t_rfid_hj_to_Galaxy_Update
        Return UpdateRow(AuthToken, HJToGalaxy, Function(r) r.entry_id = HJtoGlxyTrk.entry_id, HJtoGlxyTrk)
    End Function

    ''' <summary>
    ''' Replaces the row that Match finds in Table; NotFound when there is none.
    ''' </summary>
    Private Function UpdateRow(Of T)(AuthToken As String, Table As List(Of T), Match As Predicate(Of T), Row As T) As CoreResponse
        Dim Reply As CoreResponse = Nothing
        If Station(AuthToken, Reply) Is Nothing Then Return Reply
        Dim Index As Integer = Table.FindIndex(Match)
        If Index < 0 Then Return New CoreResponse(ErrorCode.NotFound, "No such entry")
        Table(Index) = Row
        Return Reply
    End Function

    Public Function t_rfid_Galaxy_to_HJ_GetByID(AuthToken As String, EntryId As Integer) As GalaxyTrackToHighjumpResponse Implements ICoreService.t_rfid_Galaxy_to_HJ_GetByID, ICoreServiceEmbedded.t_rfid_Galaxy_to_HJ_GetByID
        Return GalaxyToHJReply(AuthToken, Function(r) r.entry_id = EntryId)
    End Function

    Public Function t_rfid_Galaxy_to_HJ_GetByLP(AuthToken As String, LicensePlate As String) As GalaxyTrackToHighjumpResponse Implements ICoreService.t_rfid_Galaxy_to_HJ_GetByLP, ICoreServiceEmbedded.t_rfid_Galaxy_to_HJ_GetByLP
        Return GalaxyToHJReply(AuthToken, Function(r) r.Hu_Id = LicensePlate)
    End Function

    Private Function GalaxyToHJReply(AuthToken As String, Match As Predicate(Of GalaxyTrackToHighjump)) As GalaxyTrackToHighjumpResponse
        Dim Reply As GalaxyTrackToHighjumpResponse = Nothing
        If Station(AuthToken, Reply) Is Nothing Then Return Reply
        Reply = New GalaxyTrackToHighjumpResponse(GalaxyToHJ.FindAll(Match))
        If Reply.NumberOfHJ_To_GlxyTrk = 0 Then Reply.SetError(ErrorCode.NotFound, "No entry found")
        Reply.lstGlxyTrk_To_HJCnt = Reply.NumberOfHJ_To_GlxyTrk
        Return Reply
    End Function

    ''' <summary>
    ''' An entry_id of 0 takes the next free one; a taken one gives RecordExists.
    ''' </summary>
    Public Function t_rfid_Galaxy_to_HJ_Insert(AuthToken As String, GlxyTrkToHiJmp As GalaxyTrackToHighjump) As CoreResponse Implements ICoreService.t_rfid_Galaxy_to_HJ_Insert, ICoreServiceEmbedded.t_rfid_Galaxy_to_HJ_Insert
        Dim Reply As CoreResponse = Nothing
        If Station(AuthToken, Reply) Is Nothing Then Return Reply
        If GalaxyToHJ.Exists(Function(r) r.entry_id = GlxyTrkToHiJmp.entry_id) Then Return New CoreResponse(ErrorCode.RecordExists, "Entry " & GlxyTrkToHiJmp.entry_id & " exists")
        If GlxyTrkToHiJmp.entry_id = 0 Then GlxyTrkToHiJmp.entry_id = GalaxyToHJ.Select(Function(r) r.entry_id).DefaultIfEmpty(0).Max() + 1
        GlxyTrkToHiJmp.Record_Create_Date = DateTime.Now
        GalaxyToHJ.Add(GlxyTrkToHiJmp)
        Return Reply
    End Function

    Public Function t_rfid_Galaxy_to_HJ_Update(AuthToken As String, GlxyTrkToHiJmp As GalaxyTrackToHighjump) As CoreResponse Implements ICoreService.t_rfid_Galaxy_to_HJ_Update, ICoreServiceEmbedded.t_rfid_Galaxy_to_HJ_Update
        Return UpdateRow(AuthToken, GalaxyToHJ, Function(r) r.entry_id = GlxyTrkToHiJmp.entry_id, GlxyTrkToHiJmp)
    End Function

    Public Sub SubscribeStation() Implements ICoreService.Subscribe
        StationSubscribers(OperationContext.Current.SessionId) = OperationContext.Current.GetCallbackChannel(Of ICoreServiceEvents)()
    End Sub

    Public Sub UnsubscribeStation() Implements ICoreService.Unsubscribe
        StationSubscribers.Remove(OperationContext.Current.SessionId)
    End Sub

#End Region

#Region " ICoreUIService "

    ''' <summary>
    ''' A new subscriber is sent the current service states.
    ''' </summary>
    Public Sub SubscribeUI() Implements ICoreUIService.Subscribe
        Dim Subscriber As ICoreUIServiceEvents = OperationContext.Current.GetCallbackChannel(Of ICoreUIServiceEvents)()
        UISubscribers(OperationContext.Current.SessionId) = Subscriber
        GetServiceStatuses().ForEach(Sub(Status) Subscriber.ServiceStateChanged(Status))
    End Sub

    Public Sub UnsubscribeUI() Implements ICoreUIService.Unsubscribe
        UISubscribers.Remove(OperationContext.Current.SessionId)
    End Sub

    Public Function GetAllStations() As List(Of StationInfo) Implements ICoreUIService.GetAllStations
        Return Stations
    End Function

    Public Function UpdateStationList() As Boolean Implements ICoreUIService.UpdateStationList
        Stations.ForEach(Sub(Info) NotifyStationChanged(StationEventType.Modified, Info))
        Return True
    End Function

    ''' <summary>
    ''' One state an endpoint of the host: its contract and address, open or not.
    ''' </summary>
    Public Function GetServiceStatuses() As List(Of ServiceStatus) Implements ICoreUIService.GetServiceStatuses
        Return Host.Description.Endpoints.Select(Function(e) New ServiceStatus(e.Contract.Name & " " & e.Address.Uri.ToString(), Host.State = CommunicationState.Opened, Host.State.ToString())).ToList()
    End Function

    Public Function GetStationList() As List(Of StationMaster) Implements ICoreUIService.GetStationList
        Return Stations.Select(Function(s) s.StnMaster).ToList()
    End Function

    Public Function UpdateStation(StnMaster As StationMaster) As Boolean Implements ICoreUIService.UpdateStation
        Dim Info As StationInfo = StationByName(StnMaster.Name)
        If Info Is Nothing Then Return False
        Info.StnMaster = StnMaster
        NotifyStationChanged(StationEventType.Modified, Info)
        Return True
    End Function

    Public Function InsertStation(StnMaster As StationMaster) As Boolean Implements ICoreUIService.InsertStation
        If StationByName(StnMaster.Name) IsNot Nothing Then Return False
        Dim Info As New StationInfo(StnMaster, New StationStatus())
        Stations.Add(Info)
        NotifyStationChanged(StationEventType.Added, Info)
        Return True
    End Function

    Public Function DeleteStation(LineNumber As String) As Boolean Implements ICoreUIService.DeleteStation
        Dim Info As StationInfo = StationByName(LineNumber)
        If Info Is Nothing Then Return False
        Stations.Remove(Info)
        NotifyStationChanged(StationEventType.Removed, Info)
        Return True
    End Function

    ''' <summary>
    ''' The antenna table has no station column, so every row is given.
    ''' </summary>
    Public Function GetAntennaMasterList(StationName As String) As List(Of AntennaMaster) Implements ICoreUIService.GetAntennaMasterList
        Return Antennas
    End Function

    Public Function UpdateAntennaMaster(AntMaster As AntennaMaster) As Boolean Implements ICoreUIService.UpdateAntennaMaster
        Dim Index As Integer = Antennas.FindIndex(Function(a) a.Aisle = AntMaster.Aisle)
        If Index < 0 Then Return False
        Antennas(Index) = AntMaster
        Return True
    End Function

    Public Function InsertAntennaMaster(AntMaster As AntennaMaster) As Boolean Implements ICoreUIService.InsertAntennaMaster
        If Antennas.Exists(Function(a) a.Aisle = AntMaster.Aisle) Then Return False
        Antennas.Add(AntMaster)
        Return True
    End Function

    ''' <summary>
    ''' The table is keyed by aisle: the first argument names the row.
    ''' </summary>
    Public Function DeleteAntennaMaster(StationName As String, AntID As Integer) As Boolean Implements ICoreUIService.DeleteAntennaMaster
        Return Antennas.RemoveAll(Function(a) a.Aisle = StationName) > 0
    End Function

#End Region

End Class
