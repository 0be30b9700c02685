Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The Core service stand-in, hosted once for all the tests on the endpoints of App.config.
''' </summary>
Module StandIn

    Public ReadOnly Service As CoreService = Start()

    Private Function Start() As CoreService
        Dim Started As New CoreService(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CoreData.txt"))
        Started.Open()
        Return Started
    End Function

    Public Function StationNamed(Name As String) As StationInfo
        Return Service.Stations.Find(Function(s) s.Name = Name)
    End Function

    ''' <summary>
    ''' The index of the service's first log line that holds Text, or -1.
    ''' </summary>
    Public Function Logged(Text As String) As Integer
        SyncLock Service.Log
            Return Service.Log.FindIndex(Function(Line) Line.Contains(Text))
        End SyncLock
    End Function

    ''' <summary>
    ''' True once Condition holds, False when it still doesn't after the given seconds.
    ''' </summary>
    Public Function WaitFor(Condition As Func(Of Boolean), Optional Seconds As Integer = 20) As Boolean
        Dim Watch As Stopwatch = Stopwatch.StartNew()
        Do Until Condition()
            If Watch.Elapsed.TotalSeconds > Seconds Then Return False
            System.Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function

End Module

''' <summary>
''' A second stand-in, on the endpoint that App.config gives this type, for a service that goes away
''' and comes back.
''' </summary>
Public Class RestartedService
    Inherits CoreService

    Public Sub New()
        MyBase.New(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CoreData.txt"))
    End Sub

End Class
