' Stand-in for the maker's RenleTro.Utility library: only the members the Core calls.
Imports System.IO
Imports System.Threading

Namespace RenleTro.Utility

    ''' <summary>
    ''' A bounded, thread-safe FIFO. Dequeue and Peek wait while it is empty, Enqueue while it is
    ''' full. WaitDequeue stays signalled while items wait.
    ''' </summary>
    Public Class BlockingQueue(Of T)

        Private ReadOnly mItems As New Queue(Of T)
        Private ReadOnly mCapacity As Integer
        Private ReadOnly mItemsWaiting As New ManualResetEvent(False)

        Public Sub New(Capacity As Integer)
            mCapacity = Capacity
        End Sub

        Public ReadOnly Property WaitDequeue As WaitHandle
            Get
                Return mItemsWaiting
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                SyncLock mItems
                    Return mItems.Count
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Count = 0
            End Get
        End Property

        Public ReadOnly Property IsFull As Boolean
            Get
                Return Count >= mCapacity
            End Get
        End Property

        Public Sub Enqueue(Item As T)
            SyncLock mItems
                While mItems.Count >= mCapacity
                    Monitor.Wait(mItems)
                End While
                mItems.Enqueue(Item)
                mItemsWaiting.Set()
                Monitor.PulseAll(mItems)
            End SyncLock
        End Sub

        Public Function Dequeue() As T
            SyncLock mItems
                Dim Item As T = Peek()
                mItems.Dequeue()
                If mItems.Count = 0 Then mItemsWaiting.Reset()
                Monitor.PulseAll(mItems)
                Return Item
            End SyncLock
        End Function

        Public Function Peek() As T
            SyncLock mItems
                While mItems.Count = 0
                    Monitor.Wait(mItems)
                End While
                Return mItems.Peek()
            End SyncLock
        End Function

    End Class

    Public Class Misc

        Public Shared Function RemoveIllegalCharsInFileName(FileName As String, Replacement As String) As String
            For Each IllegalChar As Char In Path.GetInvalidFileNameChars()
                FileName = FileName.Replace(IllegalChar.ToString(), Replacement)
            Next
            Return FileName
        End Function

    End Class

End Namespace
