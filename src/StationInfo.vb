' Pairs a station's configuration with its live status and records the latest transaction. The
' log-on and log-off methods take a single DateTime.Now reading for both their own time field and
' LastTxTime, and flip the status's online flag. Name, Description and IPAddress read through
' StnMaster, and UniqueID is just Name.
Imports System.Runtime.Serialization
<DataContract()>
Public Class StationInfo
  <DataMember()> Public StnMaster As StationMaster
  <DataMember()> Public StnStatus As StationStatus
  <DataMember()> Public LastTxTime As DateTime
  <DataMember()> Public LastTransaction As String
  <DataMember()> Public LoggedOn As DateTime
  <DataMember()> Public LoggedOff As DateTime
  Public Sub New(StnMaster As StationMaster, StnStatus As StationStatus)
    Me.StnMaster = StnMaster
    Me.StnStatus = StnStatus
  End Sub
  ''' <summary>
  ''' StnStatus must not be Nothing here, unlike in IsOnLine, which treats a missing status as
  ''' offline.
  ''' </summary>
  Public Sub StationLoggedOn()
    LoggedOn = DateTime.Now
    LastTransaction = "StationLoggedOn"
    LastTxTime = LoggedOn
    StnStatus.IsOnLine = True
  End Sub
  Public Sub StationLoggedOff()
    LoggedOff = DateTime.Now
    LastTransaction = "StationLoggedOff"
    LastTxTime = LoggedOff
    StnStatus.IsOnLine = False
  End Sub
  Public Sub LogTransaction(TransactionType As String)
    LastTxTime = DateTime.Now
    LastTransaction = TransactionType
  End Sub
  Public ReadOnly Property UniqueID As String
    Get
      Return Name
    End Get
  End Property
  Public ReadOnly Property Name As String
    Get
      Return StnMaster.Name
    End Get
  End Property
  Public ReadOnly Property Description As String
    Get
      Return StnMaster.Description
    End Get
  End Property
  Public ReadOnly Property IPAddress As String
    Get
      Return StnMaster.IPAddress
    End Get
  End Property
  Public ReadOnly Property IsOnLine As Boolean
    Get
      Return StnStatus IsNot Nothing AndAlso StnStatus.IsOnLine
    End Get
  End Property
  Public Overrides Function ToString() As String
    ' Reads Name and IPAddress, so StnMaster must be set; log-on and log-off times that were never
    ' recorded print as DateTime.MinValue.
    Return String.Format("{0}, {1}, {2}, {3}, {4}, {5}, {6}", _
                                      Name, _
                                      IPAddress, _
                                      IsOnLine.ToString, _
                                      LastTxTime.ToString, _
                                      LastTransaction, _
                                      LoggedOn.ToString, _
                                      LoggedOff.ToString)
  End Function
End Class
