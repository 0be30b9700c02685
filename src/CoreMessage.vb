Imports System.Runtime.Serialization
Imports System.ServiceModel


''' <summary>
''' Base class for all Pridanor Messages
''' </summary>
<DataContract(Namespace:="http://schemas.datacontract.org/2004/07/RenleTro.GalaxyTrack.Pridanor.Core")>
Public MustInherit Class CoreMessage

    ''' <summary>
    ''' Time at which the request was created
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=0)>
    Public CurrentTime As DateTime

    ''' <summary>
    ''' Error code set by the service
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=1)>
    Public ErrCode As ErrorCode

    ''' <summary>
    ''' Error message produced by the service
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=2)>
    Public ErrMsg As String

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()

        ' Local time, not UTC. The serializer does not run constructors, so a received message
        ' keeps the time the sender set.
        CurrentTime = DateTime.Now
        ErrCode = ErrorCode.Success
        ErrMsg = ""

    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="ErrCode">Error Code</param>
    ''' <param name="ErrMsg">Error Message</param>
    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)

        ' Runs the parameterless constructor first so CurrentTime is stamped before the error
        ' fields are replaced.
        Me.New()

        Me.ErrCode = ErrCode
        Me.ErrMsg = ErrMsg

    End Sub

    ''' <summary>
    ''' Constructor, create a new message based on an exsiting message
    ''' </summary>
    ''' <param name="Msg">Existing message to base new message from</param>
    Public Sub New(ByVal Msg As CoreMessage)

        ' Copies the original time rather than restamping it. Msg must not be Nothing.
        Me.CurrentTime = Msg.CurrentTime
        Me.ErrCode = Msg.ErrCode
        Me.ErrMsg = Msg.ErrMsg

    End Sub

    ''' <summary>
    ''' Sets the error code
    ''' </summary>
    ''' <param name="ErrCode">Error code</param>
    ''' <param name="ErrMsg">Error message</param>
    Public Sub SetError(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)

        Me.ErrCode = ErrCode
        Me.ErrMsg = ErrMsg

    End Sub

    ''' <summary>
    '''  Sets the error code and message to Success 
    ''' </summary>
    Public Sub ClearError()

        ' Unlike SetError, this also restamps CurrentTime.
        CurrentTime = DateTime.Now
        ErrCode = ErrorCode.Success
        ErrMsg = ""

    End Sub

    ''' <summary>
    ''' Gets a value indicating if the current message contains an error
    ''' </summary>
    Public ReadOnly Property IsError() As Boolean
        Get
            ' Any code but Success counts as an error, including the transmission codes below.
            Return Me.ErrCode <> ErrorCode.Success
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating if the current message contains a transmission error
    ''' </summary>
    Public ReadOnly Property IsTxError As Boolean
        Get
            ' ServerFault and the codes numbered after it are the transmission errors; new enum
            ' members must keep that split.
            Return Me.ErrCode >= ErrorCode.ServerFault
        End Get
    End Property

    ''' <summary>
    ''' Returns a string representation of the current item
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
        Return String.Format("ErrCode: {0}, ErrMsg: {1}", ErrCode.ToString, ErrMsg)
    End Function

End Class
