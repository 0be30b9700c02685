Imports System.Net
Imports System.Runtime.Serialization

''' <summary>
''' A structure representing information about a station, regardless of its function.
''' </summary>
<Serializable(), _
 DataContract(), _
 System.Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
Public Class StationMaster
    Inherits CoreMessage

    ''' <summary>
    ''' CreationDate has Order 2 although it is declared later, so it goes out between
    ''' Description and ActivationKey.
    ''' </summary>
    <DataMember(Order:=0)> Public Name As String
    <DataMember(Order:=1)> Public Description As String
    <DataMember(Order:=3)> Public ActivationKey As String
    ''' <summary>
    ''' Deserialization also goes through this setter, so incoming addresses are normalized as
    ''' well.
    ''' </summary>
    <DataMember(Order:=4)> Public Property IPAddress As String
        Get
            Return mIPAddress
        End Get
        Set(value As String)
            ' The address is stored in parsed form, so "0:0:0:0:0:0:0:1" becomes "::1".
            ' Unparsable or null input stores Nothing instead of throwing.
            mIPAddress = StationMaster.FormatIPAddress(value)
        End Set
    End Property
    Protected mIPAddress As String
    <DataMember(Order:=2)> Public CreationDate As DateTime
    <DataMember(Order:=5)> Public AuthToken As String
    <DataMember(Order:=6)> Public AuthTimestamp As DateTime
    <DataMember(Order:=7)> Public LicenseKey As String
    ' The ICoreServiceEvents interface acts as the callback interface for event handlers that
    ' Server-Based clients may provide.  
    Public subscriber As ICoreServiceEvents
    Public Sub New()
        MyBase.New()
        Name = Nothing
        Description = Nothing
        AuthToken = Nothing
        mIPAddress = Nothing
    End Sub
    Public Sub New(ErrCode As ErrorCode, ErrMsg As String)
        MyBase.New()
        Name = Nothing
        Description = Nothing
        AuthToken = Nothing
        mIPAddress = Nothing
        MyBase.ErrCode = ErrCode
        MyBase.ErrMsg = ErrMsg
    End Sub
    Public Sub New(Name As String, Description As String, IPAddress As String)
        MyBase.New()
        Me.Name = Nothing
        Me.Description = Nothing
        AuthToken = Nothing
        mIPAddress = Nothing
        Me.Name = Name
        Me.Description = Description
        ' This goes through the property, so the address is normalized.
        Me.IPAddress = IPAddress
    End Sub
    Public Overrides Function ToString() As String
        ' The keys and auth token are not included here or in the debugger display.
        Return String.Join("; ", New String() {Name, Description, IPAddress, CreationDate.ToString})
    End Function

    ''' <summary>
    ''' Compares two StationMaster objects and determines if they are equal
    ''' </summary>
    ''' <param name="sc1">A StationMaster object</param>
    ''' <param name="sc2">A StationMaster object</param>
    ''' <returns>Returns true if the objects are equal, returns false if they are not equal</returns>
    Public Shared Function Compare(sc1 As StationMaster, sc2 As StationMaster) As Boolean
        ' Both arguments must be non-null. Every field is compared because And does not
        ' short-circuit. CreationDate and subscriber are not part of equality. VB string =
        ' treats Nothing and "" as equal.
        If sc1.Name = sc2.Name And
           sc1.Description = sc2.Description And
           sc1.IPAddress = sc2.IPAddress And
           sc1.ActivationKey = sc2.ActivationKey And
           sc1.AuthToken = sc2.AuthToken And
           sc1.AuthTimestamp = sc2.AuthTimestamp And
           sc1.LicenseKey = sc2.LicenseKey Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Compares this instance with a StationMaster object that is passed into it and determines 
    ''' if they are equal
    ''' </summary>
    ''' <param name="StnConfig">A StationMaster object that is compared to this instance</param>
    ''' <returns>Returns true if the objects are equal</returns>
    Public Function CompareTo(StnConfig As StationMaster) As Boolean
        Return StationMaster.Compare(Me, StnConfig)
    End Function

    ''' <summary>
    ''' Compares two StationMaster objects and returns a boolean value to indicate whether they are equal or not
    ''' </summary>
    ''' <param name="sc1">A StationMaster object</param>
    ''' <param name="sc2">A StationMaster object</param>
    ''' <returns>Returns true if the StationMaster objects are equal</returns>
    Public Shared Operator =(sc1 As StationMaster, sc2 As StationMaster) As Boolean
        ' This dereferences sc1, so test for Nothing with Is or IsNot, not =.
        Return sc1.CompareTo(sc2)
    End Operator
    ''' <summary>
    ''' Compares two StationMaster objects and returns a boolean value to indicate whether they are not equal
    ''' </summary>
    ''' <param name="sc1">A StationMaster object</param>
    ''' <param name="sc2">A StationMaster object</param>
    ''' <returns>Returns true if the StationMaster objects are not equal</returns>
    Public Shared Operator <>(sc1 As StationMaster, sc2 As StationMaster) As Boolean
        Return Not sc1.CompareTo(sc2)
    End Operator

    ''' <summary>
    ''' Any parse exception yields Nothing.
    ''' </summary>
    Protected Shared Function FormatIPAddress(IPAddress As String) As String
        Try
            Return Net.IPAddress.Parse(IPAddress).ToString
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
