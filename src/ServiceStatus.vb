' Carries a service's name, open flag, state and error message as a data contract; the
' constructors and SetState write only IsOpen and ErrMsg, so state stays UnKnown until it is
' assigned directly.
Imports System.Runtime.Serialization
<Serializable(), _
DataContract()> _
Public Class ServiceStatus


  Public Sub New()
    MyBase.New()
  End Sub
  Public Sub New(ServiceName As String, IsOpen As Boolean, ErrMsg As String)
    MyBase.New()
    Me.ServiceName = ServiceName
    Me.IsOpen = IsOpen
    Me.ErrMsg = ErrMsg
  End Sub

  <DataMember> Public ServiceName As String
  <DataMember> Public IsOpen As Boolean
  <DataMember> Public state As ServiceState
  <DataMember> Public ErrMsg As String

  Public Sub SetState(IsOpen As Boolean, ErrMsg As String)
    Me.IsOpen = IsOpen
    Me.ErrMsg = ErrMsg
  End Sub
  Public Enum ServiceState
    UnKnown
    Open
    Closed
  End Enum

End Class
