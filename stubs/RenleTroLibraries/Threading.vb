' Stand-in for the maker's RenleTro.Threading library: only the members the Core calls.
Imports System.Threading

Namespace RenleTro.Threading

    ''' <summary>
    ''' Runs ThreadMain on a background thread of its own until Stop signals ShutdownEvent.
    ''' </summary>
    Public MustInherit Class ThreadManager

        Protected ReadOnly ShutdownEvent As New ManualResetEvent(False)

        Private mThread As Thread

        Public MustOverride ReadOnly Property Name As String

        Protected MustOverride Sub ThreadMain()

        Public Sub Start()
            ShutdownEvent.Reset()
            mThread = New Thread(AddressOf ThreadMain) With {.IsBackground = True, .Name = Name}
            mThread.Start()
        End Sub

        ''' <summary>
        ''' Signals ShutdownEvent and waits until ThreadMain has returned.
        ''' </summary>
        Public Sub [Stop]()
            ShutdownEvent.Set()
            If mThread IsNot Nothing Then mThread.Join()
        End Sub

    End Class

End Namespace
