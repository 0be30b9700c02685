' Calls the generated service proxies directly against the service hosted for these checks: the
' duplex CoreClient over net.tcp and the CoreServiceEmbeddedClient over basic HTTP. Each test
' authenticates, uses the token on some requests, looks at what the service recorded and logs the
' station off, after which the token is refused.
Imports System.ServiceModel

''' <summary>
''' The proxies called directly, as a program would. Mono's duplex Close waits 60 s, so the duplex
''' proxy is aborted.
''' </summary>
Public Class ProxyTests

    ''' <summary>
    ''' The activation key used to authenticate as DOCK-02, as the service log check in the second
    ''' test bears out.
    ''' </summary>
    Private Const DOCK_02_KEY As String = "U04xMDAy"

    <Fact>
    Public Sub CoreClient_ReachesTheStationOperations()
        ' The duplex proxy needs an InstanceContext holding the callback handler that receives the
        ' service's calls.
        Dim Client As New CoreClient(New InstanceContext(New CoreCallbackHandler), "NetTcpBinding_ICoreService")
        Assert.Equal(Service.GetVersion(), Client.GetVersion())
        Dim Auth As CoreAuthResponse = Client.AuthenticateStation(DOCK_02_KEY)
        Assert.False(Auth.IsError)
        Assert.Equal("A01", Client.AisleAntennaConfig_GetByAisle(Auth.AuthToken, "A01").Aisle)
        ' A token the service never issued is refused with NotAuthorized.
        Assert.Equal(ErrorCode.NotAuthorized, Client.AisleAntennaConfig_GetByAisle("not given", "A01").ErrCode)
        Client.Subscribe()
        Assert.Equal(1, Service.StationSubscribers.Count)
        Client.Unsubscribe()
        Assert.Empty(Service.StationSubscribers)
        ' Logging off through the proxy shows up in the service's own station list.
        Client.StationLogOff(Auth.AuthToken)
        Assert.False(StationNamed("DOCK-02").IsOnLine)
        Client.Abort()
    End Sub

    <Fact>
    Public Sub CoreServiceEmbeddedClient_ReachesTheStationOperationsWithoutDuplex()
        Dim Client As New CoreServiceEmbeddedClient("BasicHttpBinding_ICoreServiceEmbedded")
        Assert.Equal(ErrorCode.InvalidActivationKey, Client.AuthenticateStation("U045OTk5").ErrCode)
        Dim Auth As CoreAuthResponse = Client.AuthenticateStation(DOCK_02_KEY)
        Assert.False(Client.LogObservation(Auth.AuthToken, StationTests.NewObservation("3034257BF7194E4000004001")).IsError)
        Assert.Contains(Service.Log, Function(Line) Line.StartsWith("DOCK-02") AndAlso Line.Contains("3034257BF7194E4000004001"))
        Assert.Equal(2, Client.GetLocations_ByAisleBay(Auth.AuthToken, "WH1", "A01", "B02").LocationList.Single().RecordId)
        Client.StationLogOff(Auth.AuthToken)
        ' After log off, the same token is refused.
        Assert.Equal(ErrorCode.NotAuthorized, Client.GetAntennaMaster(Auth.AuthToken, "A01").ErrCode)
        Client.Close()
    End Sub

End Class
