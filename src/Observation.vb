' Holds one tag read as a serializable record: when it happened, the raw EPC string with its
' parsed tag, the antenna, portal, station, user and an observation kind. EPCData and TagId are
' kept in step through their setters, so assigning either one rewrites the other's backing field,
' and TagAsString and RFIDTag read whichever form is present. The data contract carries EPCData
' rather than TagId, so a deserialized instance rebuilds its tag by parsing that string in the
' EPCData setter. ObservationTypeToString and SetObsType convert the kind to and from its name,
' and Clone copies backing fields directly without reparsing.
Imports RenleTro.RFID.EPCglobal.TDS
Imports GalaxyTrack.Pridanor.TagStructure
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' Class represents a serializable, location-free version of the ObservationEntry class.
''' </summary>
<DataContract()> _
<Serializable()> _
Partial Public Class Observation

  Public Sub New()

  End Sub
  ''' <summary>
  ''' Assigning EPCData runs its setter, so the string is parsed into TagId here, while EPCData
  ''' itself keeps the raw string rather than the hex form.
  ''' </summary>
  Public Sub New(Timestamp As DateTime,
                 EPCData As String,
                 Antenna As Integer,
                 ObsType As ObservationType,
                 UserId As String,
                 StnName As String,
                 Prtl As Integer,
                 TagTID As String)
    ObservationTime = Timestamp
    Me.EPCData = EPCData
    Me.SerializedTID = TagTID
    Me.Antenna = Antenna
    Me.ObsType = ObsType
    Me.UserId = UserId
    StationName = StnName
    Portal = Prtl
  End Sub
  Public Sub New(Timestamp As DateTime,
                 EPCData As String,
                 Antenna As Integer,
                 ObsType As ObservationType,
                 UserId As String,
                 StnName As String,
                 Prtl As String)
    ObservationTime = Timestamp
    Me.EPCData = EPCData
    Me.SerializedTID = Nothing
    Me.Antenna = Antenna
    Me.ObsType = ObsType
    Me.UserId = UserId
    StationName = StnName
    ' CInt raises an exception when Prtl is not numeric text, so "3" gives Portal 3 but a
    ' non-numeric string fails before the object is returned.
    Portal = CInt(Prtl)
  End Sub
  Public Sub New(Timestamp As DateTime, _
                 EPCData As EPCEncoding, _
                 Antenna As Integer, _
                 ObsType As ObservationType)
    ' Passes Nothing as the TID to the five-argument constructor, so StationName and UserId stay
    ' Nothing and Portal stays 0.
    Me.New(Timestamp, EPCData, Nothing, Antenna, ObsType)
  End Sub
  ''' <summary>
  ''' Goes through the TagId setter, so EPCData becomes the tag's full hex form.
  ''' </summary>
  Public Sub New(Timestamp As DateTime,
                 TagId As EPCEncoding,
                 TagTID As String,
                 Antenna As Integer,
                 ObsType As ObservationType)
    ObservationTime = Timestamp
    Me.TagId = TagId
    Me.SerializedTID = TagTID
    Me.Antenna = Antenna
    Me.ObsType = ObsType
  End Sub
  ''' <summary>
  ''' Order values set the wire order, which differs from the declaration order here; members marked
  ''' IsRequired must be present when a data contract serializer reads an instance back.
  ''' </summary>
  <DataMemberAttribute(IsRequired:=True, Order:=0)> _
  Public ObservationTime As DateTime  ' Observation Time
  <DataMemberAttribute(IsRequired:=True, Order:=1)> _
  Public Property EPCData As String
    Get
      Return mEPCData
    End Get
    Set(value As String)
      ' An empty or Nothing string clears both forms, so TagAsString then returns Nothing.
      If Not String.IsNullOrEmpty(value) Then
        'Stations often return TagId values that contain various combinations of whitespace and
        'the standard format.  The EPCEncodingFactory.TryParse() method is introduced to accomodate this problem.
        TagId = Nothing
        EPCEncodingFactory.TryParse(value, TagId)
        mEPCData = value
      Else
        mEPCData = Nothing
        mTagId = Nothing
      End If
    End Set
  End Property
  Protected mEPCData As String
  <XmlIgnore()> _
  Public Property TagId As EPCEncoding
    Get
      Return mTagId
    End Get
    Set(value As EPCEncoding)
      ' Setting a tag overwrites EPCData with GetHexStringFull's output, so a whitespace-padded
      ' string assigned earlier through EPCData is replaced.
      If value IsNot Nothing Then
        mTagId = value
        mEPCData = mTagId.GetHexStringFull()
      Else
        mTagId = Nothing
        mEPCData = Nothing
      End If
    End Set
  End Property
  Protected mTagId As EPCEncoding
  <XmlIgnore()> _
  Public ReadOnly Property RFIDTag As LicensePlateTag128
    Get
      ' Yields Nothing when there is no parsed tag or when the tag is some other EPCEncoding type.
      Return TryCast(TagId, LicensePlateTag128)
    End Get
  End Property
  <XmlElement("TagId")> _
  Protected Property XmlTagId As String
    Get
      Return mTagId.ToString
    End Get
    Set(value As String)
      ' Unlike the EPCData setter, this path clears and reparses only mTagId and leaves mEPCData
      ' untouched.
      mTagId = Nothing
      EPCEncodingFactory.TryParse(value, mTagId)
    End Set
  End Property
  Public ReadOnly Property TagAsString As String
    Get
      ' Prefers the tag URI of a parsed tag, so a string that never parsed is still shown in its
      ' raw form.
      If mTagId IsNot Nothing Then
        Return mTagId.GetTagUriString
      Else
        Return mEPCData
      End If
    End Get
  End Property
  ''' <summary>
  ''' Returns the enum member's own name for each listed kind; Unknown, and any value outside the
  ''' enum, fall to "UnknownObservationType".
  ''' </summary>
  Public Shared Function ObservationTypeToString(ObsType As ObservationType) As String
    Select Case ObsType
      Case ObservationType.WalkthruVisibility : Return "WalkthruVisibility"
      Case ObservationType.ItemRetrieved : Return "ItemRetrieved"
      Case ObservationType.ItemRemoved : Return "ItemRemoved"
      Case ObservationType.ItemAdded : Return "ItemAdded"
      Case ObservationType.ItemLoaded : Return "ItemLoaded"
      Case ObservationType.ItemUnloaded : Return "ItemUnloaded"
      Case ObservationType.ItemLoadedError : Return "ItemLoadedError"
      Case ObservationType.ItemUnloadedError : Return "ItemUnloadedError"
      Case ObservationType.ItemBackordered : Return "ItemBackordered"
      Case ObservationType.Initialize : Return "Initialize"
      Case ObservationType.Visibility : Return "Visibility"
      Case ObservationType.Visibility_New : Return "Visibility_New"
      Case ObservationType.Visibility_Duplicate : Return "Visibility_Duplicate"
      Case ObservationType.PortalVisibility : Return "PortalVisibility"
      Case ObservationType.Deactivate : Return "Deactivate"
      Case ObservationType.AdminVisibility : Return "AdminVisibility"
      Case ObservationType.DrivethruEnter : Return "DrivethruEnter"
      Case ObservationType.DrivethruExit : Return "DrivethruExit"
      Case ObservationType.MusterVisibility : Return "MusterVisibility"
      Case Else : Return "UnknownObservationType"
    End Select
  End Function
  Public ReadOnly Property ObsTypeAsString As String
    Get
      Return ObservationTypeToString(Me.ObsType)
    End Get
  End Property
  Public Sub SetObsType(value As String)
    ' Inverse of ObservationTypeToString: any string that is not one of these names, including
    ' "UnknownObservationType" and Nothing, sets Unknown, so converting any member to its name and
    ' back gives the same member.
    Select Case value
      Case "Initialize" : ObsType = ObservationType.Initialize
      Case "Visibility" : ObsType = ObservationType.Visibility
      Case "Visibility_New" : ObsType = ObservationType.Visibility_New
      Case "Visibility_Duplicate" : ObsType = ObservationType.Visibility_Duplicate
      Case "PortalVisibility" : ObsType = ObservationType.PortalVisibility
      Case "Deactivate" : ObsType = ObservationType.Deactivate
      Case "AdminVisibility" : ObsType = ObservationType.AdminVisibility
      Case "DrivethruEnter" : ObsType = ObservationType.DrivethruEnter
      Case "DrivethruExit" : ObsType = ObservationType.DrivethruExit
      Case "MusterVisibility" : ObsType = ObservationType.MusterVisibility
      Case "WalkthruVisibility" : ObsType = ObservationType.WalkthruVisibility
      Case "ItemRetrieved" : ObsType = ObservationType.ItemRetrieved
      Case "ItemRemoved" : ObsType = ObservationType.ItemRemoved
      Case "ItemAdded" : ObsType = ObservationType.ItemAdded
      Case "ItemLoaded" : ObsType = ObservationType.ItemLoaded
      Case "ItemUnloaded" : ObsType = ObservationType.ItemUnloaded
      Case "ItemLoadedError" : ObsType = ObservationType.ItemLoadedError
      Case "ItemUnloadedError" : ObsType = ObservationType.ItemUnloadedError
      Case "ItemBackordered" : ObsType = ObservationType.ItemBackordered
      Case Else : ObsType = ObservationType.Unknown
    End Select
  End Sub
  ''' <summary>
  ''' Members number from 0 in declared order, so Unknown is 0 and is what ObsType holds on a new
  ''' Observation; inserting a member renumbers every member after it.
  ''' </summary>
  Public Enum ObservationType
    Unknown
    Initialize
    Visibility
    Visibility_New
    Visibility_Duplicate
    PortalVisibility
    Deactivate
    DrivethruEnter
    DrivethruExit
    WalkthruVisibility
    AdminVisibility
    MusterVisibility
    ItemRetrieved
    ItemRemoved
    ItemAdded
    ItemLoaded
    ItemUnloaded
    ItemLoadedError
    ItemUnloadedError
    ItemBackordered
  End Enum
  <DataMemberAttribute(IsRequired:=True, Order:=4)> _
  Public ObsType As ObservationType
  <DataMemberAttribute(IsRequired:=False, Order:=5)> _
  Public Antenna As Integer
  <DataMemberAttribute(IsRequired:=False, Order:=6)> _
  Public SerializedTID As String ' serialized, no TDS processing
  <DataMemberAttribute(IsRequired:=False, Order:=2)> _
  Public Portal As Integer
  <DataMemberAttribute(IsRequired:=True, Order:=3)> _
  Public StationName As String
  <DataMemberAttribute(IsRequired:=False, Order:=8)> _
  Public UserId As String
  <DataMemberAttribute(IsRequired:=False, Order:=7)> _
  Public ErrorCode As Integer
  <DataMemberAttribute(IsRequired:=False, Order:=9)> _
  Public Code1 As String
  ''' <summary>
  ''' Copies backing fields directly so no setter reparses the EPC string; the copy refers to the
  ''' same tag object as the original.
  ''' </summary>
  Public Function Clone() As Observation
    Dim ob = New Observation
    ob.ObservationTime = Me.ObservationTime
    ob.mEPCData = Me.mEPCData
    ob.SerializedTID = Me.SerializedTID
    ob.Portal = Me.Portal
    ob.StationName = Me.StationName
    ob.Antenna = Me.Antenna
    ob.ObsType = Me.ObsType
    ob.UserId = Me.UserId
    ob.ErrorCode = Me.ErrorCode
    ob.Code1 = Me.Code1
    ob.mTagId = Me.mTagId
    Return ob
  End Function
  Public Overrides Function ToString() As String
    ' A parsed tag shows up twice, once as its URI through TagAsString and again as the stored
    ' mEPCData string.
    Return String.Format("{0} {1} {2} {3} {4} {5} {6} {7} {8} {9}", ObservationTime, TagAsString, SerializedTID, StationName, Portal, Antenna.ToString, ObsType.ToString, ErrorCode.ToString, Code1, mEPCData)
  End Function
End Class
