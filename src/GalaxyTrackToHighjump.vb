Imports System.Runtime.Serialization

''' <summary>
''' Class for Holding the Galaxy Track information that will be sent to Highjump.
''' </summary>
''' 
<Serializable()> _
<CLSCompliant(False)> _
<DataContract()> _
<DebuggerDisplay("{ToString(),nq}")> _
Public Class GalaxyTrackToHighjump
    Inherits CoreMessage

    ''' <summary>
    ''' Entry Unique ID
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember(Order:=0)> _
    Public entry_id As Integer

    ''' <summary>
    ''' Date record created
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember(Order:=1)> _
    Public Record_Create_Date As DateTime

    ''' <summary>
    ''' Processed
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember(Order:=2)> _
    Public Processed As String

    ''' <summary>
    ''' Err_Msg
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember(Order:=3)> _
    Public Err_Msg As String

    ''' <summary>
    ''' Process Date
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember(Order:=4)> _
    Public Process_Date As DateTime

    ''' <summary>
    ''' Date Time Scanned
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember(Order:=5)> _
    Public Date_Time_Scanned As DateTime

    ''' <summary>
    ''' Device
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember(Order:=6)> _
    Public Device As String

    ''' <summary>
    ''' Warehouse ID
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember(Order:=7)> _
    Public Wh_Id As String

    ''' <summary>
    ''' Hu_Id
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember(Order:=8)> _
    Public Hu_Id As String

    ''' <summary>
    ''' Location ID
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember(Order:=9)> _
    Public Location_Id As String

    ''' <summary>
    ''' Galaxy Location
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember(Order:=10)> _
    Public Galaxy_Location As String

    ''' <summary>
    ''' Expected Location
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember(Order:=11)> _
    Public Expected_Location As String

    ''' <summary>
    ''' Tag ID
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember(Order:=12)> _
    Public Tag_Id As String

    ''' <summary>
    ''' Relative Signal Strength
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember(Order:=13)> _
    Public Relative_Signal_Strength As Integer



    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="ErrCode">Error code</param>
    ''' <param name="ErrMsg">Error message</param>
    Public Sub New(ErrCode As ErrorCode, ErrMsg As String)

        ' VB runs the parameterless base constructor first, so CurrentTime is stamped here too.
        ' Err_Msg is a separate member from the inherited ErrMsg and stays Nothing.
        Me.ErrCode = ErrCode
        Me.ErrMsg = ErrMsg

    End Sub


End Class

''' <summary>
''' Container to wrap a list of Galaxy Track to Highjump Messages
''' </summary>
''' <remarks></remarks>
<DataContract()> _
Public Class GalaxyTrackToHighjumpResponse
    Inherits CoreMessage

    ''' <summary>
    ''' List objects returned by request
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember(Order:=0)> _
    Public lstGlxyTrk_To_HJ As List(Of GalaxyTrackToHighjump)

    ''' <summary>
    ''' Number of List objects returned
    ''' </summary>
    ''' <remarks></remarks>
    <DataMember(Order:=1)> _
    Public lstGlxyTrk_To_HJCnt As Integer

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()

        ' The list starts empty rather than Nothing. No constructor sets lstGlxyTrk_To_HJCnt;
        ' NumberOfHJ_To_GlxyTrk counts the list instead.
        Me.lstGlxyTrk_To_HJ = New List(Of GalaxyTrackToHighjump)

    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="ErrCode"></param>
    ''' <param name="ErrMsg"></param>
    ''' <remarks></remarks>
    Public Sub New(ErrCode As ErrorCode, ErrMsg As String)

        MyBase.New(ErrCode, ErrMsg)
        Me.lstGlxyTrk_To_HJ = New List(Of GalaxyTrackToHighjump)

    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Public Sub New(value As List(Of GalaxyTrackToHighjump))

        ' Items are copied into a new list, so the caller's list is not shared. AddRange throws if
        ' value is Nothing.
        Me.lstGlxyTrk_To_HJ = New List(Of GalaxyTrackToHighjump)

        If Not (Me.lstGlxyTrk_To_HJ Is Nothing) Then

            Me.lstGlxyTrk_To_HJ.AddRange(value)

        End If

    End Sub

    ''' <summary>
    ''' Function determines how many Galaxy Track to Highjump messages there are
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NumberOfHJ_To_GlxyTrk() As Integer

        ' Deserialization does not run constructors, so the list is Nothing when the sender
        ' omitted it.
        If Me.lstGlxyTrk_To_HJ Is Nothing Then

            Return 0

        Else

            Return Me.lstGlxyTrk_To_HJ.Count


        End If

    End Function

    ''' <summary>
    ''' Returns a string representation of the current item
    ''' </summary>
    ''' <returns>String representation of the current item</returns>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String

        ' Only the error fields are shown, not the list or its count.
        Return MyBase.ToString

    End Function



End Class
