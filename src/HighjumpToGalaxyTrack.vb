' Defines the data-contract message types this service exchanges: a warehouse track record with
' its list response, a generic error response, an RFID location with value equality and its list
' response, and a reader observation of a tag. All but the observation derive from CoreMessage,
' whose inherited ErrCode and ErrMsg carry the error state that every error constructor fills in.
' A list response is built in one of three ways: empty, from an error, or by copying a caller's
' list. The observation keeps its raw EPC text and a parsed tag object in step through two
' properties, so setting either one updates the other.
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.ComponentModel
Imports RenleTro.RFID


''' <summary>
''' DataMember Order fixes the serialized element order, 0 through 14, so the wire order does not
''' depend on the order of the field declarations.
''' </summary>
<Serializable()> _
   <System.Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
   <System.Runtime.Serialization.DataContract()> _
<CLSCompliant(False)> _
Public Class HighjumpToGalaxyTrack
    Inherits CoreMessage

    <System.Runtime.Serialization.DataMember(Order:=0)> _
    Public entry_id As Integer
    <System.Runtime.Serialization.DataMember(Order:=1)> _
     Public Record_Create_Date As Date


    <System.Runtime.Serialization.DataMember(Order:=2)> _
    Public Processed As String
    <System.Runtime.Serialization.DataMember(Order:=3)> _
   Public Err_Msg As String


    <System.Runtime.Serialization.DataMember(Order:=4)> _
    Public Process_Date As DateTime

    <System.Runtime.Serialization.DataMember(Order:=5)> _
    Public Type As String

    <System.Runtime.Serialization.DataMember(Order:=6)> _
    Public Wh_Id As String

    <System.Runtime.Serialization.DataMember(Order:=7)> _
    Public Hu_Id As String

    <System.Runtime.Serialization.DataMember(Order:=8)> _
    Public Location_Id As String


    <System.Runtime.Serialization.DataMember(Order:=9)> _
    Public Capacity_Qty As Integer

    <System.Runtime.Serialization.DataMember(Order:=10)> _
    Public Galaxy_Location As String

    <System.Runtime.Serialization.DataMember(Order:=11)> _
    Public Location_Type As String

    <System.Runtime.Serialization.DataMember(Order:=12)> _
   Public Item_Number As String

    <System.Runtime.Serialization.DataMember(Order:=13)> _
  Public Lot_Number As String

    <System.Runtime.Serialization.DataMember(Order:=14)> _
  Public Tag_Id As String


    Public Sub New()
        MyBase.New()
    End Sub


    ''' <summary>
    ''' Assigns the inherited ErrCode and ErrMsg directly after the parameterless base constructor.
    ''' The record's data fields therefore keep their defaults: Nothing, 0 or Date.MinValue.
    ''' </summary>
    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New()

        Me.ErrCode = ErrCode
        Me.ErrMsg = ErrMsg
    End Sub
End Class

<Serializable()> _
<System.Runtime.Serialization.DataContract()> _
<CLSCompliant(False)> _
<System.Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
Public Class HighjumpToGalaxyTrackResponse
    Inherits CoreMessage


    <System.Runtime.Serialization.DataMember(Order:=0)>
    Public lstHJ_To_GlxyTrk As List(Of HighjumpToGalaxyTrack)

    <System.Runtime.Serialization.DataMember(Order:=1)>
    Public HJ_To_GlsyTrkCnt As Integer

    ''' <summary>
    ''' Each constructor creates an empty list, so callers can Add records without a null check.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        lstHJ_To_GlxyTrk = New List(Of HighjumpToGalaxyTrack)
    End Sub


    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
        lstHJ_To_GlxyTrk = New List(Of HighjumpToGalaxyTrack)

    End Sub

    ''' <summary>
    ''' Copies the caller's references into a new list. Later adds or removes on the caller's list
    ''' do not change this response, but the record objects themselves are shared.
    ''' </summary>
    Public Sub New(ByVal value As List(Of HighjumpToGalaxyTrack))
        MyBase.New()
        lstHJ_To_GlxyTrk = New List(Of HighjumpToGalaxyTrack)

        If (lstHJ_To_GlxyTrk IsNot Nothing) Then
            lstHJ_To_GlxyTrk.AddRange(value)
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when the list is Nothing, which can happen on an instance rebuilt by
    ''' DataContractSerializer because it does not run constructors. Otherwise it returns the list's
    ''' Count.
    ''' </summary>
    Public Function NumberOfHJ_To_GlxyTrk() As Integer
        If (lstHJ_To_GlxyTrk Is Nothing) Then
            Return 0
        End If
        Return lstHJ_To_GlxyTrk.Count
    End Function

    ''' <summary>
    ''' Defers to CoreMessage's text, so the debugger display does not include the list contents.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return MyBase.ToString
    End Function

End Class

<CLSCompliant(False)> _
<System.Serializable()> _
<System.Runtime.Serialization.DataContract()> _
<System.Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
Public Class CoreResponse
    Inherits CoreMessage

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

    Public Overrides Function ToString() As String
        ' With ErrMsg "timeout", this yields "ErrCode:" followed by ErrCode.ToString(), then
        ' ",ErrMsg:timeout". A Nothing ErrMsg formats as empty.
        Return String.Format("ErrCode:{0},ErrMsg:{1}", ErrCode.ToString(), ErrMsg)
    End Function

End Class

''' <summary>
''' RFID location record with field-by-field equality: the = and &lt;&gt; operators compare two
''' instances by value rather than by reference.
''' </summary>
<Serializable()> _
  <CLSCompliant(False)> _
 <System.Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
<System.Runtime.Serialization.DataContract()> _
Public Class Location
    Inherits CoreMessage
    <System.Runtime.Serialization.DataMember(Order:=0)> _
    Public RecordId As Integer

    <System.Runtime.Serialization.DataMember(Order:=1)> _
    Public RFIDEPC As String

    <System.Runtime.Serialization.DataMember(Order:=2)>
    Public RFIDTID As String
    <System.Runtime.Serialization.DataMember(Order:=3)>
    Public Warehouse As String

    <System.Runtime.Serialization.DataMember(Order:=4)>
    Public Aisle As String

    <System.Runtime.Serialization.DataMember(Order:=5)>
    Public Bay As String

    <System.Runtime.Serialization.DataMember(Order:=6)>
    Public Status As String

    <System.Runtime.Serialization.DataMember(Order:=7)>
    Public TimeStamp As DateTime
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New()
        Me.ErrCode = ErrCode
        Me.ErrMsg = ErrMsg
    End Sub

    Public Sub New(ByVal RecordId As Integer, ByVal RFIDEPC As String, ByVal RFIDTID As String, ByVal Warehouse As String,
                   ByVal Aisle As String, ByVal Bay As String, ByVal Status As String, ByVal TimeStamp As DateTime)
        MyBase.New()
        Me.RecordId = RecordId
        Me.RFIDEPC = RFIDEPC
        Me.RFIDTID = RFIDTID
        Me.Warehouse = Warehouse
        Me.Aisle = Aisle
        Me.Bay = Bay
        Me.Status = Status
        Me.TimeStamp = TimeStamp
    End Sub

    Public Overrides Function ToString() As String
        ' Joins all eight fields with commas, and Nothing strings become empty. For example,
        ' record 7 with no TID yields "7,<epc>,,<warehouse>,..." with the timestamp last.
        Return String.Join(",", {RecordId.ToString(), RFIDEPC, RFIDTID, Warehouse, Aisle, Bay, Status, TimeStamp.ToString()})
    End Function
    ''' <summary>
    ''' Uses And rather than AndAlso, so every field is compared even after a mismatch. VB's string
    ''' = treats Nothing and "" as equal, so a Nothing Bay matches an empty one. TimeStamp compares
    ''' by DateTime value.
    ''' </summary>
    Public Shared Function Compare(ByVal Location1 As Location, ByVal Location2 As Location) As Boolean
        Return ((Location1.RecordId = Location2.RecordId) And (Location1.RFIDEPC = Location2.RFIDEPC) And (Location1.RFIDTID = Location2.RFIDTID) And
                (Location1.Warehouse = Location2.Warehouse) And (Location1.Aisle = Location2.Aisle) And (Location1.Bay = Location2.Bay) And (Location1.Status = Location2.Status) And (Location1.TimeStamp = Location2.TimeStamp))
    End Function

    Public Function CompareTo(ByVal Location1 As Location) As Boolean
        Return Compare(Me, Location1)
    End Function
    ''' <summary>
    ''' Both operators delegate to Compare through CompareTo, keeping one definition of equality. VB
    ''' requires = and &lt;&gt; to be declared as a pair.
    ''' </summary>
    Public Shared Operator =(ByVal Location1 As Location, ByVal Location2 As Location) As Boolean
        Return Location1.CompareTo(Location2)
    End Operator

    Public Shared Operator <>(ByVal Location1 As Location, ByVal Location2 As Location) As Boolean
        Return Not (Location1.CompareTo(Location2))
    End Operator
End Class

<System.Serializable()>
<System.Diagnostics.DebuggerDisplay("{ToString(),nq}")>
<System.CLSCompliant(False)>
<System.Runtime.Serialization.DataContract()>
Public Class LocationListResponse
    Inherits CoreMessage


    <System.Runtime.Serialization.DataMember(Order:=0)>
    Public LocationList As List(Of Location)

    <System.Runtime.Serialization.DataMember(Order:=1)>
    Public LocationCnt As Integer

    ''' <summary>
    ''' LocationList stays Nothing here and in the error constructor, because only the list
    ''' constructor creates it. Code that reads a response should allow for a Nothing list.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

    ''' <summary>
    ''' Copies the caller's Location references into a fresh list. The caller's list object is not
    ''' kept.
    ''' </summary>
    Public Sub New(ByVal value As List(Of Location))
        MyBase.New()
        LocationList = New List(Of Location)

        If (LocationList IsNot Nothing) Then
            LocationList.AddRange(value)
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return MyBase.ToString
    End Function

End Class


''' <summary>
''' Observation of a tag at a reader station, and it does not inherit CoreMessage. IsRequired
''' members must be present when DataContractSerializer reads a message, or deserialization fails.
''' </summary>
<System.Serializable()> _
<System.Runtime.Serialization.DataContract()> _
Public Class ObservationLocation

    <System.Runtime.Serialization.DataMember(IsRequired:=True, Order:=0)> _
    Public ObservationTime As Date

    ''' <summary>
    ''' Because this is a DataMember property, deserialization runs the setter, so TagId is rebuilt
    ''' from the incoming string.
    ''' </summary>
    <System.Runtime.Serialization.DataMember(IsRequired:=True, Order:=1)> _
    Public Property EPCData As String
        Get
            Return mEPCData
        End Get
        Set(ByVal value As String)
            If String.IsNullOrEmpty(value) = False Then
                ' Clearing TagId first means a string that yields no tag cannot leave the previous
                ' tag behind.
                Me.TagId = Nothing
                ' TagId is passed as a property argument, so any value VB writes back is assigned
                ' through the TagId setter. That setter overwrites mEPCData with the tag's hex
                ' form, which is why the raw string is assigned afterward and wins. When no tag
                ' comes back, TagId stays Nothing and mEPCData still holds the text.
                EPCglobal.TDS.EPCEncodingFactory.TryParse(value, Me.TagId)
                mEPCData = value
            Else
                ' Nothing or empty input clears both backing fields directly, without going
                ' through the TagId setter.
                mEPCData = Nothing
                mTagId = Nothing
            End If
        End Set
    End Property

    <System.Runtime.Serialization.DataMember(IsRequired:=True, Order:=2)> _
    Public StationName As String

    <System.Runtime.Serialization.DataMember(IsRequired:=True, Order:=3)> _
    Public ObsType As ObservationType

    ''' <summary>
    ''' Unknown = 0 is what an ObsType field holds when it is never assigned.
    ''' </summary>
    Public Enum ObservationType
        Unknown = 0
        Initialize = 1
        Visibility = 2
        PortalVisibility = 3
        Deactivate = 4
        ItemRetrieved = 5
        ItemRemoved = 6
        ItemAdded = 7
    End Enum

    <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=4)> _
    Public Antenna As Integer

    <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=5)> _
    Public RSSI As Integer

    <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=6)> _
    Public SerializedTID As String

    ''' <summary>
    ''' If the reader or the XML message contained an error code of any kind then it is recorded here.
    ''' </summary>
    ''' <remarks>0 indicates no error.</remarks> 
    <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=7)> _
    Public ErrorCode As Integer

    <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=8)> _
    Public UserId As String

    <System.Runtime.Serialization.DataMember(IsRequired:=False, Order:=9)> _
    Public Code1 As String

    ''' <summary>
    ''' Backing fields kept in step by EPCData and TagId. They are not data members, so only
    ''' EPCData's string is serialized.
    ''' </summary>
    Protected mEPCData As String
    Protected mTagId As EPCglobal.TDS.EPCEncoding

#Region " Tag as String and Tag Object "

    <Xml.Serialization.XmlIgnore()> _
    Public Property TagId As EPCglobal.TDS.EPCEncoding
        Get
            Return mTagId
        End Get
        Set(ByVal value As EPCglobal.TDS.EPCEncoding)
            ' Setting a tag rewrites mEPCData as its full hex string, so EPCData then reflects the
            ' tag object. Setting Nothing clears both fields.
            If (value IsNot Nothing) Then
                mTagId = value
                ' Try to keep the string HEX value of our EPC in synch
                mEPCData = mTagId.GetHexStringFull
            Else
                mTagId = Nothing
                mEPCData = Nothing
            End If
        End Set
    End Property

    <Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property RFIDTag As Global.GalaxyTrack.Pridanor.TagStructure.BayTag96
        Get
            ' TryCast yields Nothing when there is no tag or when the parsed tag is of a different
            ' encoding type.
            Return TryCast(TagId, Global.GalaxyTrack.Pridanor.TagStructure.BayTag96)
        End Get
    End Property

    Public ReadOnly Property TagAsString As String
        Get
            ' Prefers the parsed tag's URI form. Without a parsed tag it falls back to the raw EPC
            ' text, which may be Nothing.
            If (mTagId IsNot Nothing) Then
                Return mTagId.GetTagUriString
            Else
                Return mEPCData
            End If
        End Get
    End Property

#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal Timestamp As Date, ByVal EPCData As String, ByVal StnName As String,
                   ByVal ObsType As ObservationType, ByVal Antenna As Integer, ByVal RSSI As Integer,
                   ByVal TagTID As String, ByVal UserId As String)
        MyBase.New()
        Me.ObservationTime = Timestamp
        ' Assigns through the EPCData property, so the tag is parsed during construction.
        ' ErrorCode and Code1 keep their defaults in both overloads.
        Me.EPCData = EPCData
        Me.StationName = StnName
        Me.ObsType = ObsType
        Me.Antenna = Antenna
        Me.RSSI = RSSI
        Me.SerializedTID = TagTID
        Me.UserId = UserId
    End Sub

    Public Sub New(ByVal Timestamp As Date, ByVal EPCData As String, ByVal StnName As String,
                   ByVal ObsType As ObservationType, ByVal Antenna As Integer, ByVal RSSI As Integer,
                    ByVal UserId As String)
        MyBase.New()
        Me.ObservationTime = Timestamp
        Me.EPCData = EPCData
        Me.StationName = StnName
        Me.ObsType = ObsType
        Me.Antenna = Antenna
        Me.RSSI = RSSI
        ' This overload has no TID argument, so SerializedTID is explicitly Nothing.
        Me.SerializedTID = Nothing
        Me.UserId = UserId
    End Sub

    ''' <summary>
    ''' Returns the same text as the enum member names, but values outside the enum map to
    ''' "Unknown". For example, CType(9, ObservationType) gives "Unknown", where ObsType.ToString
    ''' would give "9".
    ''' </summary>
    Public Shared Function ObservationTypeToString(ByVal ObsType As ObservationType) As String
        Select Case (ObsType)
            Case ObservationType.Initialize : Return "Initialize"
            Case ObservationType.Visibility : Return "Visibility"
            Case ObservationType.PortalVisibility : Return "PortalVisibility"
            Case ObservationType.Deactivate : Return "Deactivate"

            Case ObservationType.ItemRetrieved : Return "ItemRetrieved"
            Case ObservationType.ItemRemoved : Return "ItemRemoved"
            Case ObservationType.ItemAdded : Return "ItemAdded"

            Case Else : Return "Unknown"
        End Select
    End Function

    Public ReadOnly Property ObsTypeAsString As String
        Get
            Return ObservationTypeToString(Me.ObsType)
        End Get
    End Property

    ''' <summary>
    ''' Inverse of ObservationTypeToString: each of its strings round-trips. Any other string,
    ''' including Nothing, sets Unknown. Matching follows Option Compare, which is binary by
    ''' default, so "visibility" would give Unknown.
    ''' </summary>
    Public Sub SetObsType(ByVal value As String)
        Select Case value
            Case "Initialize" : ObsType = ObservationType.Initialize
            Case "Visibility" : ObsType = ObservationType.Visibility
            Case "PortalVisibility" : ObsType = ObservationType.PortalVisibility
            Case "Deactivate" : ObsType = ObservationType.Deactivate
            Case "ItemRetrieved" : ObsType = ObservationType.ItemRetrieved
            Case "ItemRemoved" : ObsType = ObservationType.ItemRemoved
            Case "ItemAdded" : ObsType = ObservationType.ItemAdded
            Case Else : ObsType = ObservationType.Unknown
        End Select
    End Sub

    ''' <summary>
    ''' Copies the backing fields directly instead of assigning EPCData. The tag is therefore not
    ''' re-parsed, and the clone refers to the same tag object.
    ''' </summary>
    Public Function Clone() As ObservationLocation
        Return New ObservationLocation With {.ObservationTime = Me.ObservationTime,
                                             .mEPCData = mEPCData,
                                             .SerializedTID = Me.SerializedTID, .StationName = Me.StationName,
                                             .Antenna = Me.Antenna, .RSSI = Me.RSSI, .ObsType = Me.ObsType,
                                             .UserId = Me.UserId, .ErrorCode = Me.ErrorCode, .Code1 = Me.Code1, .mTagId = Me.mTagId}

    End Function

    Public Overrides Function ToString() As String
        ' Type uses the enum's own ToString rather than ObservationTypeToString. Tag and EPCData
        ' differ once a tag has parsed, because Tag shows the URI form and EPCData the stored
        ' text.
        Return String.Format("{0}, Tag={1}, SerializedTID={2}, Stn={3}, Antenna={4}, RSSI={5}, Type={6}, ErrCode={7}, Code1={8}, EPCData={9} ",
                           Me.ObservationTime, TagAsString, SerializedTID, StationName, Antenna.ToString, RSSI.ToString,
                           Me.ObsType.ToString, Me.ErrorCode.ToString, Code1, mEPCData)
    End Function

End Class
