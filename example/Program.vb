''' <summary>
''' The library in use against the Core service stand-in: a UI client and a station, whose serial
''' number is the first argument, logging one observation for each EPC that follows.
''' </summary>
Module Program

    Function Main(Args As String()) As Integer
        If Args.Length = 0 Then
            Console.WriteLine("Usage: Example.exe SerialNumber [EPC ...]")
            Return 2
        End If
        Dim UI As New CoreUIClientControl("NetTcpBinding_ICoreUIService")
        Dim Station As New CoreClientControl("NetTcpBinding_ICoreService", Args(0))
        AddHandler Station.AuthenticationChanged, Sub(sender, AuthRsp) Console.WriteLine("Authentication: {0}", AuthRsp)
        UI.Start()
        Station.Start()
        WaitFor(Function() Station.IsConnected OrElse Station.LastErrorCode = ErrorCode.InvalidActivationKey)
        Console.WriteLine("Connected: {0}, LastErrorCode: {1}", Station.IsConnected, Station.LastErrorCode)

        ' Offline, observations would be kept on disk for a later run; this one only logs them when connected.
        For Each EPC As String In If(Station.IsConnected, Args.Skip(1), {})
            Console.WriteLine("LogObservation {0}: {1}", EPC, Station.LogObservation(New Observation(DateTime.Now, EPC, 1, Observation.ObservationType.Visibility, Environment.UserName, Nothing, 0, Nothing)))
        Next
        ' The station's thread sends what is queued at once; give it a moment.
        Threading.Thread.Sleep(2000)
        Console.WriteLine("LastErrorCode: {0} {1}", Station.LastErrorCode, Station.LastErrorMessage)
        For Each EPC As String In Args.Skip(1)
            Dim Reply As LocationListResponse = Nothing
            If Station.GetLocations_ByEPC(EPC, Reply) Then
                For Each Found As Location In Reply.LocationList
                    Console.WriteLine("Location of {0}: {1}", EPC, Found)
                Next
            Else
                Console.WriteLine("Location of {0}: {1}", EPC, Reply)
            End If
        Next

        WaitFor(Function() UI.IsConnected)
        For Each Info As StationInfo In UI.GetAllStations()
            Console.WriteLine("Station: {0}", Info)
        Next
        Console.WriteLine("Stopping (Mono's duplex close may take a minute)")
        Dim Stopping As Threading.Tasks.Task = Threading.Tasks.Task.Run(AddressOf UI.Stop)
        Station.Stop()
        Stopping.Wait()
        Return 0
    End Function

    Private Sub WaitFor(Condition As Func(Of Boolean))
        Dim Deadline As DateTime = DateTime.Now.AddSeconds(30)
        While Not Condition() AndAlso DateTime.Now < Deadline
            Threading.Thread.Sleep(100)
        End While
    End Sub

End Module
