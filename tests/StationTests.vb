Imports System.IO
Imports System.Threading.Tasks

''' <summary>
''' A started CoreClientControl against the stand-in. Mono's duplex Close waits 60 s, so a control
''' is stopped in the background once the service has seen it log off.
''' </summary>
Public Class StationTests

    Private Const ENDPOINT As String = "NetTcpBinding_ICoreService"

    Friend Shared Function StartStation(SerialNumber As String, Optional RemoteUri As String = Nothing) As CoreClientControl
        Dim Station As New CoreClientControl(ENDPOINT, SerialNumber)
        If RemoteUri IsNot Nothing Then Station.Restart(ENDPOINT, RemoteUri, SerialNumber)
        Station.Start()
        Return Station
    End Function

    ''' <summary>
    ''' Stops the control and waits until the service has seen the station log off.
    ''' </summary>
    Friend Shared Sub StopStation(Station As CoreClientControl, Name As String)
        Task.Run(AddressOf Station.Stop)
        Assert.True(WaitFor(Function() StationNamed(Name).LastTransaction = "StationLoggedOff"))
    End Sub

    <Fact>
    Public Sub Authenticates_WithSerialNumber_AndStaysConnected()
        Dim Connected As New List(Of Boolean)
        Dim Station As New CoreClientControl(ENDPOINT, "SN1001")
        AddHandler Station.ConnectionStatusChanged, Sub(sender, IsConnected) Connected.Add(IsConnected)
        Station.Start()
        Assert.True(WaitFor(Function() Station.IsConnected))
        Assert.Equal(ErrorCode.Success, Station.LastErrorCode)
        Assert.True(Connected.Contains(True))
        Assert.True(StationNamed("DOCK-01").IsOnLine)
        Assert.True(Station.UpTime > TimeSpan.Zero)
        StopStation(Station, "DOCK-01")
        Assert.False(StationNamed("DOCK-01").IsOnLine)
    End Sub

End Class
