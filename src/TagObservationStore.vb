Imports System.IO
Imports System.Runtime.Serialization
Imports RenleTro.Logger

''' <summary>
''' The on-disk store of the observations that a station keeps while it is offline. Each
''' observation is one file in the folder, named by its address, and a lower address is an older
''' observation. Every call reads the folder, so what it holds survives a restart of the process.
''' </summary>
Public Class TagObservationStore

    Private Const OBS_FILE_EXTENSION As String = ".obs"

    ''' <summary>
    ''' Also the lock that keeps two stores of one process from taking the same address.
    ''' </summary>
    Private Shared ReadOnly mSerializer As New DataContractSerializer(GetType(Observation))

    Private ReadOnly mstrDirPath As String

    Public Sub New(DirPath As String)
        mstrDirPath = DirPath
    End Sub

    Public Function IsEmpty() As Boolean
        Return (GetAddresses().Count = 0)
    End Function

    ''' <summary>
    ''' The observation takes the address after the newest one held.
    ''' </summary>
    Public Sub PersistObservation(Obs As Observation)
        SyncLock mSerializer
            Dim lstAddresses As List(Of Integer) = GetAddresses()
            Dim intAddress As Integer = If(lstAddresses.Count = 0, 1, lstAddresses(lstAddresses.Count - 1) + 1)
            Using objStream As New FileStream(GetFilePath(intAddress), FileMode.CreateNew)
                mSerializer.WriteObject(objStream, Obs)
            End Using
        End SyncLock
    End Sub

    ''' <summary>
    ''' Gives the oldest observation and its address. False when the store is empty or the oldest
    ''' entry can't be read.
    ''' </summary>
    Public Function GetNextObservation(ByRef Address As Integer, ByRef Obs As Observation) As Boolean
        Dim lstAddresses As List(Of Integer) = GetAddresses()
        If (lstAddresses.Count = 0) Then Return False
        Address = lstAddresses(0)
        Obs = ReadObservation(GetFilePath(Address))
        Return (Obs IsNot Nothing)
    End Function

    Public Sub RemoveObservation(Address As Integer)
        File.Delete(GetFilePath(Address))
    End Sub

    ''' <summary>
    ''' Drops every file of the folder that can't be read back as an observation.
    ''' </summary>
    Public Sub CleanUp()
        For Each strFile As String In Directory.GetFiles(mstrDirPath)
            If (ReadObservation(strFile) Is Nothing) Then File.Delete(strFile)
        Next
    End Sub

    Private Function ReadObservation(FilePath As String) As Observation
        Try
            Using objStream As New FileStream(FilePath, FileMode.Open, FileAccess.Read)
                Return DirectCast(mSerializer.ReadObject(objStream), Observation)
            End Using
        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.WARNING, "GalaxyTrack - TagObservationStore - ""Cannot read {0}: {1}""", FilePath, ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The addresses held, oldest first.
    ''' </summary>
    Private Function GetAddresses() As List(Of Integer)
        Dim lstAddresses As New List(Of Integer)
        Dim intAddress As Integer
        For Each strFile As String In Directory.GetFiles(mstrDirPath, "*" & OBS_FILE_EXTENSION)
            If Integer.TryParse(Path.GetFileNameWithoutExtension(strFile), intAddress) Then lstAddresses.Add(intAddress)
        Next
        lstAddresses.Sort()
        Return lstAddresses
    End Function

    Private Function GetFilePath(Address As Integer) As String
        Return Path.Combine(mstrDirPath, Address.ToString() & OBS_FILE_EXTENSION)
    End Function

End Class
