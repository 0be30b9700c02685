Imports System.ServiceModel

Public Class ProxyTests

    Private Const DOCK_01_KEY As String = "U04xMDAx"

    <Fact>
    Public Sub CoreClient_ReachesTheStationOperations()
        Dim Service As CoreService = StandIn.Service
        Dim Client As New CoreClient(New InstanceContext(New CoreCallbackHandler), "NetTcpBinding_ICoreService")
        Assert.Equal(Service.GetVersion(), Client.GetVersion())
        Dim Auth As CoreAuthResponse = Client.AuthenticateStation(DOCK_01_KEY)
        Assert.False(Auth.IsError)
        Assert.Equal("A01", Client.AisleAntennaConfig_GetByAisle(Auth.AuthToken, "A01").Aisle)
        Assert.Equal(ErrorCode.NotAuthorized, Client.AisleAntennaConfig_GetByAisle("not given", "A01").ErrCode)
        Client.Subscribe()
        Assert.Equal(1, Service.StationSubscribers.Count)
        Client.Unsubscribe()
        Assert.Empty(Service.StationSubscribers)
        Dim Watch = Stopwatch.StartNew()
        Try
            Client.Close()
        Catch ex As Exception
            Console.WriteLine("close: " & ex.GetType().Name)
        End Try
        Console.WriteLine("close took " & Watch.ElapsedMilliseconds)
    End Sub

End Class
