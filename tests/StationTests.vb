' Runs CoreClientControl stations against the hosted service and checks the results in the
' service's station list and log. StopStation lets Stop run on the thread pool and waits instead
' for the service to record the log off. The offline test moves the control between an address its
' observations don't reach and the configured endpoint, to show that observations are queued on
' disk and replayed oldest first. Another test aborts and reopens a second service.
' ConnectedStation gives StationRequestTests one station that stays connected across all its
' tests, so those tests share its session and the service's data.
Imports System.IO
Imports System.Threading.Tasks

''' <summary>
''' Started CoreClientControls against the stand-in, one at a time, since they share the ObsStore
''' folder. Mono's duplex Close waits 60 s, so a control is stopped in the background once its
''' thread has ended.
''' </summary>
Public Class StationTests

    ''' <summary>
    ''' The endpoint configuration name that every control here is created with.
    ''' </summary>
    Friend Const ENDPOINT As String = "NetTcpBinding_ICoreService"

    ''' <summary>
    ''' The station name is fixed and the TID is Nothing; EPC may be any text, including text that
    ''' is not a tag.
    ''' </summary>
    Friend Shared Function NewObservation(EPC As String) As Observation
        Return New Observation(DateTime.Now, EPC, 1, Observation.ObservationType.Visibility, "tester", "DOCK", 0, Nothing)
    End Function

    ''' <summary>
    ''' Stops the control and waits until the service has seen the station log off.
    ''' </summary>
    Friend Shared Sub StopStation(Station As CoreClientControl, Name As String)
        ' Stop is not awaited; the service's record of the log off is what the test waits for.
        Task.Run(AddressOf Station.Stop)
        Assert.True(WaitFor(Function() StationNamed(Name).LastTransaction = "StationLoggedOff"))
    End Sub

    <Fact>
    Public Sub Authenticates_StaysConnected_AndLogsOffWhenStopped()
        Dim Connected As New List(Of Boolean)
        Dim Station As New CoreClientControl(ENDPOINT, "SN1001")
        AddHandler Station.ConnectionStatusChanged, Sub(sender, IsConnected) Connected.Add(IsConnected)
        Station.Start()
        ' The test polls for a True from ConnectionStatusChanged rather than expecting one by the
        ' time Start returns.
        Assert.True(WaitFor(Function() Connected.Contains(True)))
        Assert.True(Station.IsConnected)
        Assert.Equal(ErrorCode.Success, Station.LastErrorCode)
        Assert.True(StationNamed("DOCK-01").IsOnLine)
        Assert.True(Station.UpTime > TimeSpan.Zero)
        StopStation(Station, "DOCK-01")
        Assert.False(StationNamed("DOCK-01").IsOnLine)
    End Sub

    <Fact>
    Public Sub UnknownSerialNumber_GivesInvalidActivationKey_AndNothingIsSent()
        Dim Replies As New List(Of CoreAuthResponse)
        Dim Station As New CoreClientControl(ENDPOINT, "SN9999")
        AddHandler Station.AuthenticationChanged, Sub(sender, AuthRsp) Replies.Add(AuthRsp)
        Station.Start()
        ' An unknown serial number ends in InvalidActivationKey, which the AuthenticationChanged
        ' handler also receives.
        Assert.True(WaitFor(Function() Station.LastErrorCode = ErrorCode.InvalidActivationKey))
        Assert.Contains(Replies, Function(r) r.ErrCode = ErrorCode.InvalidActivationKey)
        Assert.False(Station.IsConnected)
        Dim Reply As CoreResponse = Nothing
        ' Without authentication, LogDeactivate returns False and fills Reply with NotAuthorized
        ' instead of leaving it Nothing.
        Assert.False(Station.LogDeactivate(NewObservation("3034257BF7194E4000003001"), Reply))
        Assert.Equal(ErrorCode.NotAuthorized, Reply.ErrCode)
        ' No log off is waited for, since this station never logged on.
        Task.Run(AddressOf Station.Stop)
    End Sub

    <Fact>
    Public Sub Offline_KeepsObservationsOnDisk_AndSendsThemOldestFirst_AfterRestart_PastARefusedOne()
        ' A store opened on the control's ObsStore folder lets the test watch what the control
        ' keeps on disk.
        Dim Store As New TagObservationStore(Path.Combine(CoreClientControl.GetCommonAppDataPath(), "ObsStore"))
        Dim EPCs As String() = {"3034257BF7194E4000002001", "3034257BF7194E4000002002"}
        Dim Station As New CoreClientControl(ENDPOINT, "SN1001")
        ' Before Start, the control is pointed at an address from which, as the check below shows,
        ' observations never reach the service.
        Station.Restart(ENDPOINT, "net.tcp://localhost:18709/CoreService", "SN1001")
        Station.Start()
        ' LogObservation returns True even for text that is not a tag.
        Assert.True(Station.LogObservation(NewObservation("not a tag")))
        For Each EPC As String In EPCs
            Assert.True(Station.LogObservation(NewObservation(EPC)))
        Next
        ' The test waits for the queue to reach disk, then allows a second for any send before
        ' checking that nothing was logged.
        Assert.True(WaitFor(Function() Not Store.IsEmpty()))
        System.Threading.Thread.Sleep(1000)
        Assert.Equal(-1, Logged(EPCs(0)))

        ' The control switches to SN1002 without an explicit address, and the checks below show
        ' that it then reaches the hosted service as DOCK-02.
        Station.Restart(ENDPOINT, Nothing, "SN1002")
        Assert.True(WaitFor(Function() Logged(EPCs(1)) >= 0))
        ' The first EPC was queued while the control ran as SN1001, yet it is logged under
        ' DOCK-02, the station sending at the time.
        Assert.StartsWith("DOCK-02", Service.Log(Logged(EPCs(0))))
        Assert.True(Logged(EPCs(0)) < Logged(EPCs(1)))
        ' The store ends empty, so the 'not a tag' entry stored first was also taken off instead
        ' of holding up the queue.
        Assert.True(Store.IsEmpty())
        StopStation(Station, "DOCK-02")
    End Sub

    <Fact>
    Public Sub ARequestFails_WhenTheServiceGoesAway_AndTheStationReconnects_WhenItIsBack()
        Dim Connected As New List(Of Boolean)
        ' A second service, reached at the address given to Restart below, that the test can abort
        ' and reopen.
        Dim Restarted As New RestartedService()
        Restarted.Open()
        Dim Station As New CoreClientControl(ENDPOINT, "SN1001")
        AddHandler Station.ConnectionStatusChanged, Sub(sender, IsConnected) Connected.Add(IsConnected)
        Station.Restart(ENDPOINT, "net.tcp://localhost:18711/CoreService", "SN1001")
        Station.Start()
        Assert.True(WaitFor(Function() Restarted.Stations(0).LastTransaction = "SetStationStatus"))
        ' Aborting the host drops the service at once, after the station has been seen sending
        ' SetStationStatus.
        Restarted.Host.Abort()
        Dim Reply As LocationListResponse = Nothing
        Assert.False(Station.GetLocations_ByEPC("3034257BF7194E4000001A85", Reply))
        ' With the service gone, the request returns False with ServerFault instead of throwing.
        Assert.Equal(ErrorCode.ServerFault, Reply.ErrCode)

        ' Earlier changes are cleared, so the wait below counts only a reconnection to the
        ' reopened service.
        Connected.Clear()
        Restarted.Open()
        ' The wait is 40 seconds, twice the default, because the control has to find the service
        ' again by itself.
        Assert.True(WaitFor(Function() Connected.Contains(True), 40))
        Assert.True(Station.GetLocations_ByEPC("3034257BF7194E4000001A85", Reply))
        Task.Run(AddressOf Station.Stop)
        Assert.True(WaitFor(Function() Restarted.Stations(0).LastTransaction = "StationLoggedOff"))
        Restarted.Host.Abort()
    End Sub

End Class

''' <summary>
''' One connected station for the requests that go through it.
''' </summary>
Public Class ConnectedStation
    Implements IDisposable

    Public ReadOnly Station As New CoreClientControl(StationTests.ENDPOINT, "SN1001")

    Public Sub New()
        Station.Start()
        ' The fixture is ready only once the station is connected, so every test starts with a
        ' live session.
        Assert.True(WaitFor(Function() Station.IsConnected))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StationTests.StopStation(Station, "DOCK-01")
    End Sub

End Class

''' <summary>
''' xUnit builds the fixture once for the class, so these tests share one station, and changes such
''' as LP0002's Processed flag stay in the service for later tests.
''' </summary>
Public Class StationRequestTests
    Implements IClassFixture(Of ConnectedStation)

    Private ReadOnly Station As CoreClientControl

    Public Sub New(Fixture As ConnectedStation)
        Station = Fixture.Station
    End Sub

    <Fact>
    Public Sub LogObservation_IsQueuedAndSent_AndARefusedOneHoldsUpNoOther()
        ' The 'not a tag' observation is queued ahead of the real one, and the real one still gets
        ' logged.
        Assert.True(Station.LogObservation(StationTests.NewObservation("not a tag")))
        Assert.True(Station.LogObservation(StationTests.NewObservation("3034257BF7194E4000001001")))
        Assert.True(WaitFor(Function() Logged("3034257BF7194E4000001001") >= 0))
        Assert.StartsWith("DOCK-01 LogObservation", Service.Log(Logged("3034257BF7194E4000001001")))
    End Sub

    <Fact>
    Public Sub LogDeactivate_IsSentAtOnce()
        Dim Obs As Observation = StationTests.NewObservation("3034257BF7194E4000001002")
        Obs.ObsType = Observation.ObservationType.Deactivate
        Dim Reply As CoreResponse = Nothing
        ' The log is read straight after the call returns, with no wait, so the deactivation has
        ' reached the service by then.
        Assert.True(Station.LogDeactivate(Obs, Reply))
        Assert.Contains("Deactivate", Service.Log(Logged("3034257BF7194E4000001002")))
    End Sub

    <Fact>
    Public Sub SetStationStatus_ReachesTheService()
        Station.SetStationStatus(True, True)
        Assert.True(WaitFor(Function() StationNamed("DOCK-01").StnStatus.IsRunning AndAlso StationNamed("DOCK-01").StnStatus.IsEnabled))
        Assert.True(StationNamed("DOCK-01").IsOnLine)
    End Sub

    <Fact>
    Public Sub LogLocation_ReachesTheService()
        Dim Init As New ObservationLocation(DateTime.Now, "3034257BF7194E4000001003", "DOCK-01", ObservationLocation.ObservationType.Initialize, 2, -60, "tester")
        Dim Reply As CoreResponse = Nothing
        Assert.True(Station.LogLocation(Init, Reply))
        Assert.StartsWith("DOCK-01 LogLocation", Service.Log(Logged("3034257BF7194E4000001003")))
        Assert.Equal(ErrorCode.Success, Station.LastErrorCode)
    End Sub

    <Fact>
    Public Sub GetLocations_ByAisleBay_TID_AndEPC()
        Dim Reply As LocationListResponse = Nothing
        ' Reply is reused, and each call replaces it.
        Assert.True(Station.GetLocations_ByAisleBay("WH1", "A01", "B02", Reply))
        Assert.Equal(2, Reply.LocationList.Single().RecordId)
        Assert.True(Station.GetLocations_ByEPC("3034257BF7194E4000001A85", Reply))
        Assert.Equal(1, Reply.LocationCnt)
        Assert.Equal("Active", Reply.LocationList.Single().Status)
        Assert.True(Station.GetLocations_ByTID("E2003412012345678902", Reply))
        Assert.Equal("B02", Reply.LocationList.Single().Bay)
        ' Record 3 is an inactive assignment.
        Assert.False(Station.GetLocations_ByTID("E2003412012345678903", Reply))
        Assert.Equal(ErrorCode.NotFound, Reply.ErrCode)
    End Sub

    <Fact>
    Public Sub GetAntennaMaster_OfAnAisle()
        Dim Reply As AntennaMaster = Nothing
        Assert.True(Station.GetAntennaMaster("A01", Reply))
        Assert.True(Reply.Reader1Ant1Enabled)
        Assert.Equal(30.5, Reply.Reader1Ant1Pwr)
        ' An unknown aisle returns False with NotFound in the reply.
        Assert.False(Station.GetAntennaMaster("A99", Reply))
        Assert.Equal(ErrorCode.NotFound, Reply.ErrCode)
    End Sub

    <Fact>
    Public Sub HighJumpToGalaxyTrack_GetByLP_GetAll_Update()
        Dim Reply As HighjumpToGalaxyTrackResponse = Nothing
        Assert.True(Station.t_rfid_hj_to_Galaxy_GetAll(Reply))
        ' GetAll is checked against the size of the service's own table.
        Assert.Equal(Service.HJToGalaxy.Count, Reply.HJ_To_GlsyTrkCnt)
        Assert.True(Station.t_rfid_hj_to_Galaxy_GetByLP("LP0002", Reply))
        Dim Row As HighjumpToGalaxyTrack = Reply.lstHJ_To_GlxyTrk.Single()
        ' Processed is changed on the returned copy and sent back through Update, and reading the
        ' row again shows the service kept it.
        Row.Processed = "Y"
        Dim Updated As CoreResponse = Nothing
        Assert.True(Station.t_rfid_hj_to_Galaxy_Update(Row, Updated))
        Assert.True(Station.t_rfid_hj_to_Galaxy_GetByLP("LP0002", Reply))
        Assert.Equal("Y", Reply.lstHJ_To_GlxyTrk.Single().Processed)
        Assert.False(Station.t_rfid_hj_to_Galaxy_GetByLP("LP9999", Reply))
    End Sub

    <Fact>
    Public Sub GalaxyTrackToHighJump_Insert_GetByLP_GetByID_Update()
        Dim Reply As CoreResponse = Nothing
        ' No entry_id is set here; the service assigns one on insert, as the lookup below shows.
        Dim Row As New GalaxyTrackToHighjump With {.Hu_Id = "LP0100", .Wh_Id = "WH1", .Device = "DOCK-01", .Tag_Id = "3034257BF7194E4000001004"}
        Assert.True(Station.t_rfid_Galaxy_to_HJ_Insert(Row, Reply))
        Dim Found As GalaxyTrackToHighjumpResponse = Nothing
        Assert.True(Station.t_rfid_Galaxy_to_HJ_GetByLP("LP0100", Found))
        Row = Found.lstGlxyTrk_To_HJ.Single()
        Assert.NotEqual(0, Row.entry_id)
        ' The read-back row is refused on a second insert, and its RecordExists code is checked
        ' through LastErrorCode.
        Assert.False(Station.t_rfid_Galaxy_to_HJ_Insert(Row, Reply))
        Assert.Equal(ErrorCode.RecordExists, Station.LastErrorCode)
        Row.Processed = "Y"
        Assert.True(Station.t_rfid_Galaxy_to_HJ_Update(Row, Reply))
        Assert.True(Station.t_rfid_Galaxy_to_HJ_GetByID(Row.entry_id, Found))
        Assert.Equal("Y", Found.lstGlxyTrk_To_HJ.Single().Processed)
    End Sub

End Class
