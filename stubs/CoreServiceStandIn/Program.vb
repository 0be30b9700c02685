' Stand-in for the Core service, which this repository doesn't hold: hosts CoreService on the
' endpoints of App.config, with the data file given as the argument (CoreData.txt beside it by
' default), until it is stopped.
Imports System.IO

Module Program

    Sub Main(Args As String())
        Dim Service As New CoreService(If(Args.Length > 0, Args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CoreData.txt")))
        Service.Open()
        For Each Status As ServiceStatus In Service.GetServiceStatuses()
            Console.WriteLine("{0}: {1}", Status.ServiceName, Status.ErrMsg)
        Next
        Console.WriteLine("Core service stand-in {0} runs with {1} stations; Ctrl+C stops it.", Service.GetVersion(), Service.Stations.Count)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
