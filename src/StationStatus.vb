Imports System.Runtime.Serialization

''' <summary>
''' Monitor uses this structure on a periodic basis to poll each station to check for its uptime,
''' if it is running, if it is enabled in its current service group, and if it is online.
''' </summary>
<Serializable(), _
 DataContract(), _
 System.Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
Public Class StationStatus
    <DataMember(Order:=0)> Public UpTime As TimeSpan
    <DataMember(Order:=1)> Public IsOnLine As Boolean
    <DataMember(Order:=2)> Public IsEnabled As Boolean
    <DataMember(Order:=3)> Public IsRunning As Boolean

    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' A status built from values is always marked online.
    ''' </summary>
    Public Sub New(UpTime As TimeSpan, IsEnabled As Boolean, IsRunning As Boolean)
        Me.UpTime = UpTime
        Me.IsOnLine = True
        Me.IsEnabled = IsEnabled
        Me.IsRunning = IsRunning
    End Sub
    ''' <summary>
    ''' StnStatus must be non-null. All four fields are copied by value.
    ''' </summary>
    Public Sub Copy(StnStatus As StationStatus)
        Me.UpTime = StnStatus.UpTime
        Me.IsOnLine = StnStatus.IsOnLine
        Me.IsEnabled = StnStatus.IsEnabled
        Me.IsRunning = StnStatus.IsRunning
    End Sub
    ''' <summary>
    ''' This returns the instance to the same values as the parameterless constructor.
    ''' </summary>
    Public Sub Reset()
        Me.UpTime = TimeSpan.Zero
        Me.IsOnLine = False
        Me.IsEnabled = False
        Me.IsRunning = False
    End Sub
    Public Overrides Function ToString() As String
        ' UpTime is not shown.
        Return String.Format("IsOnLine={0}, IsEnabled={1}, IsRunning={2}", If(IsOnLine, "True", "False"), If(IsEnabled, "True", "False"), If(IsRunning, "True", "False"))
    End Function
    ''' <summary>
    ''' Compares two StationStatus objects and determines if they are equal
    ''' </summary>
    ''' <param name="ss1">A StationStatus object</param>
    ''' <param name="ss2">A StationStatus object</param>
    Public Shared Function Compare(ss1 As StationStatus, ss2 As StationStatus) As Boolean
        ' UpTime is compared too. Two polls of the same running station differ whenever its
        ' uptime has advanced.
        If ss1.UpTime = ss2.UpTime And
           ss1.IsOnLine = ss2.IsOnLine And
           ss1.IsEnabled = ss2.IsEnabled And
           ss1.IsRunning = ss2.IsRunning Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Compares this instance with a StationStatus object that is passed into it
    ''' </summary>
    Public Function CompareTo(StnStatus As StationStatus) As Boolean
        Return StationStatus.Compare(Me, StnStatus)
    End Function
    ''' <summary>
    ''' Compares two StationStatus objects and returns if they are equal
    ''' </summary>
    ''' <param name="ss1">A StationStatus object</param>
    ''' <param name="ss2">A StationStatus object</param>
    ''' <returns>Returns true if the StationStatus objects are equal</returns>
    Public Shared Operator =(ss1 As StationStatus, ss2 As StationStatus) As Boolean
        ' This dereferences ss1, so test for Nothing with Is or IsNot, not =.
        Return ss1.CompareTo(ss2)
    End Operator
    ''' <summary>
    ''' Compares two StationStatus objects and returns if they are not equal
    ''' </summary>
    ''' <param name="ss1">A StationStatus object</param>
    ''' <param name="ss2">A StationStatus object</param>
    ''' <returns>Returns true if the StationStatus objects are not equal</returns>
    Public Shared Operator <>(ss1 As StationStatus, ss2 As StationStatus) As Boolean
        Return Not ss1.CompareTo(ss2)
    End Operator

End Class
