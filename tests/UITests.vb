' RunningUI starts one CoreUIClientControl for the UI tests and records its connection changes and
' the service states reported through the shared callback event. It is ready only when it is
' connected and three states have arrived. UITests reads that control and also opens its own
' CoreUIClient proxies through WithClient to insert, update and delete stations and antenna
' configurations. The callback events are shared events, so each handler stays attached only while
' it is needed and is removed in a Finally block or in Dispose. The events heard are kept as text
' under a lock.
Imports System.ServiceModel
Imports System.Threading.Tasks

''' <summary>
''' One started CoreUIClientControl, subscribed to the stand-in, for the UI tests.
''' </summary>
Public Class RunningUI
    Implements IDisposable

    ''' <summary>
    ''' One UI control that every test in UITests shares through the class fixture.
    ''' </summary>
    Public ReadOnly UI As New CoreUIClientControl("NetTcpBinding_ICoreUIService")
    Public ReadOnly Connected As New List(Of Boolean)
    Public ReadOnly ServiceStates As New List(Of ServiceStatus)

    Public Sub New()
        AddHandler UI.ConnectionStatusChanged, Sub(sender, IsConnected) Connected.Add(IsConnected)
        ' ServiceStateStateChanged is a shared event, so this handler has to be removed in Dispose
        ' or later callbacks would keep adding to this list.
        AddHandler CoreUICallbackHandler.ServiceStateStateChanged, AddressOf ServiceStates.Add
        UI.Start()
        ' Three states are awaited, matching the count that GetServiceStatuses returns below.
        Assert.True(WaitFor(Function() Connected.Contains(True) AndAlso ServiceStates.Count = 3))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RemoveHandler CoreUICallbackHandler.ServiceStateStateChanged, AddressOf ServiceStates.Add
        ' Stop runs on the thread pool and is not awaited.
        Task.Run(AddressOf UI.Stop)
    End Sub

End Class

Public Class UITests
    Implements IClassFixture(Of RunningUI)

    Private ReadOnly Fixture As RunningUI
    ''' <summary>
    ''' Texts such as 'Added DOCK-09', heard while Heard is attached; each test gets a new list.
    ''' </summary>
    Private ReadOnly Events As New List(Of String)

    Public Sub New(Fixture As RunningUI)
        Me.Fixture = Fixture
    End Sub

    Private Sub Heard(EventType As StationEventType, StnInfo As StationInfo)
        ' Callbacks and the test's polling can reach the list at the same time, so both go through
        ' this lock.
        SyncLock Events
            Events.Add(EventType.ToString() & " " & StnInfo.Name)
        End SyncLock
    End Sub

    Private Function HeardEvent(Text As String) As Boolean
        SyncLock Events
            Return Events.Contains(Text)
        End SyncLock
    End Function

    ''' <summary>
    ''' A CoreUIClient of its own, with the test listening to the shared callback events.
    ''' </summary>
    Private Sub WithClient(Use As Action(Of CoreUIClient))
        ' The client gets its own callback handler, but the events it raises are shared, so Heard
        ' is attached only around Use.
        Dim Client As New CoreUIClient(New InstanceContext(New CoreUICallbackHandler), "NetTcpBinding_ICoreUIService")
        AddHandler CoreUICallbackHandler.StationEvent, AddressOf Heard
        Try
            Use(Client)
        Finally
            RemoveHandler CoreUICallbackHandler.StationEvent, AddressOf Heard
            Client.Abort()
        End Try
    End Sub

    <Fact>
    Public Sub Control_ListsStationsAndServiceStates()
        ' The last connection change the control reported is True, so it is still connected.
        Assert.Equal(True, Fixture.Connected.Last())
        Dim Names As List(Of String) = Fixture.UI.GetAllStations().Select(Function(s) s.Name).ToList()
        Assert.Contains("DOCK-01", Names)
        Assert.Contains("DOCK-02", Names)
        Dim States As List(Of ServiceStatus) = Fixture.UI.GetServiceStatuses()
        Assert.Equal(3, States.Count)
        Assert.All(States, Sub(s) Assert.True(s.IsOpen))
        ' At least one state that arrived by callback belongs to ICoreUIService.
        Assert.Contains(Fixture.ServiceStates, Function(s) s.ServiceName.StartsWith("ICoreUIService"))
    End Sub

    <Fact>
    Public Sub Callbacks_RaiseStationEvent()
        AddHandler CoreUICallbackHandler.StationEvent, AddressOf Heard
        Try
            ' Refreshing the control's list makes the callbacks report each known station as
            ' Modified.
            Fixture.UI.UpdateStationList()
            Assert.True(WaitFor(Function() HeardEvent("Modified DOCK-01") AndAlso HeardEvent("Modified DOCK-02")))
        Finally
            RemoveHandler CoreUICallbackHandler.StationEvent, AddressOf Heard
        End Try
    End Sub

    <Fact>
    Public Sub Client_InsertsUpdatesAndDeletesStations()
        WithClient(Sub(Client)
                       ' The fully written IPv6 address is stored in its short form, as
                       ' GetStationList shows below.
                       Dim Station As New StationMaster("DOCK-09", "Dock door 9", "0:0:0:0:0:0:0:1") With {.ActivationKey = "U04xMDA5"}
                       Assert.True(Client.InsertStation(Station))
                       ' A second insert of the same station fails instead of adding a duplicate.
                       Assert.False(Client.InsertStation(Station))
                       Assert.True(WaitFor(Function() HeardEvent("Added DOCK-09")))
                       Station.Description = "Dock door 9, north"
                       Assert.True(Client.UpdateStation(Station))
                       Assert.Equal("::1", Client.GetStationList().Single(Function(s) s.Name = "DOCK-09").IPAddress)
                       ' The update shows up in the service's own station list as well as through
                       ' the proxy.
                       Assert.Equal("Dock door 9, north", StationNamed("DOCK-09").Description)
                       Assert.True(Client.DeleteStation("DOCK-09"))
                       ' Deleting a station that is already gone returns False.
                       Assert.False(Client.DeleteStation("DOCK-09"))
                       Assert.DoesNotContain(Client.GetStationList(), Function(s) s.Name = "DOCK-09")
                       Assert.True(WaitFor(Function() HeardEvent("Removed DOCK-09")))
                   End Sub)
    End Sub

    <Fact>
    Public Sub Client_InsertsUpdatesAndDeletesAntennaConfigurations()
        WithClient(Sub(Client)
                       Dim Antenna As New AntennaMaster With {.Aisle = "A09", .AntennaConfig = "1 antenna"}
                       Assert.True(Client.InsertAntennaMaster(Antenna))
                       ' Inserting the same aisle twice fails.
                       Assert.False(Client.InsertAntennaMaster(Antenna))
                       Antenna.Reader2Ant3Enabled = True
                       Assert.True(Client.UpdateAntennaMaster(Antenna))
                       Assert.True(Client.GetAntennaMasterList("DOCK-01").Single(Function(a) a.Aisle = "A09").Reader2Ant3Enabled)
                       Assert.True(Client.DeleteAntennaMaster("A09", 0))
                       Assert.DoesNotContain(Client.GetAntennaMasterList("DOCK-01"), Function(a) a.Aisle = "A09")
                       ' Updating a configuration that has been deleted fails.
                       Assert.False(Client.UpdateAntennaMaster(Antenna))
                   End Sub)
    End Sub

End Class
