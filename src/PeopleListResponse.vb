Imports System.Runtime.Serialization

''' <summary>
''' List of employees
''' </summary>
<Serializable()>
<DataContract>
<System.Diagnostics.DebuggerDisplay("{ToString(),nq}")>
<CLSCompliant(False)>
Public Class PeopleListResponse
    Inherits CoreMessage

    ''' <summary>
    ''' List of people
    ''' </summary>
    <DataMember(Order:=0)>
    Public People As Generic.List(Of Personnel)

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
        ' People is left Nothing here; NumberOfEmployees treats that as zero.
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Basic constructor
    ''' </summary>
    ''' <param name="ErrCode">Error code</param>
    ''' <param name="ErrMsg">Error message</param>
    Public Sub New(ErrCode As ErrorCode, ErrMsg As String)
        ' People is also left Nothing here.
        MyBase.New(ErrCode, ErrMsg)
    End Sub

    ''' <summary>
    ''' Possible constructor
    ''' </summary>
    ''' <param name="value">List of personnel</param>
    Public Sub New(value As Generic.List(Of Personnel))

        ' VB calls the parameterless base constructor first, so the time and Success are set.
        ' The items are copied into a new list, so later changes to the caller's list are not
        ' seen here. AddRange throws if value is Nothing.
        Me.People = New Generic.List(Of Personnel)

        If Not (Me.People Is Nothing) Then
            Me.People.AddRange(value)
        End If

    End Sub

    ''' <summary>
    ''' Gets the number of employees
    ''' </summary>
    ''' <returns>Total number of employees</returns>
    Public Function NumberOfEmployees() As Integer

        ' People can be Nothing after the first two constructors, or after deserialization
        ' when the sender omitted it.
        If Me.People Is Nothing Then Return 0
        Return Me.People.Count

    End Function

    ''' <summary>
    ''' Returns a string representation of the current item
    ''' </summary>
    ''' <returns>String representation of the current item</returns>
    Public Overrides Function ToString() As String

        ' Only the error fields are shown, and this is also what the debugger displays for the
        ' type.
        Return MyBase.ToString

    End Function

End Class

''' <summary>
''' Class for holding information for an individual employee
''' </summary>
<Serializable()>
<DataContract>
Public Class Personnel

    ''' <summary>
    ''' These members have no Order, so they go on the wire in alphabetical order of name;
    ''' renaming a field changes both its wire name and its position.
    ''' </summary>
    <DataMember()>
    Public RecID As Integer

    <DataMember()>
    Public BadgeType As Integer

    <DataMember()>
    Public TagEPC As String

    <DataMember()>
    Public TagTID As String

    <DataMember()>
    Public TagInitDate As DateTime

    <DataMember()>
    Public TempTagEPC As String

    <DataMember()>
    Public TempTagTID As String

    <DataMember()>
    Public TempTagInitDate As DateTime

    <DataMember()>
    Public FirstName As String

    <DataMember()>
    Public LastName As String

    <DataMember()>
    Public Status As String

    <DataMember()>
    Public TimeStamp As DateTime

    <DataMember()>
    Public OnSite As Int16

    <DataMember()>
    Public GateScanTime As DateTime

    <DataMember()>
    Public SentToCloud As Int16

    <DataMember()>
    Public CompanyName As String

    ''' <summary>
    ''' Basic constructor
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Generate a copy of the current item
    ''' </summary>
    ''' <returns></returns>
    Public Function Clone() As Personnel
        ' Every field is a value type or a String, so this member-by-member copy shares
        ' nothing mutable with the original.
        Return New Personnel With {.RecID = Me.RecID _
                                   , .BadgeType = Me.BadgeType _
                                   , .TagEPC = Me.TagEPC _
                                   , .TagTID = Me.TagTID _
                                   , .TagInitDate = Me.TagInitDate _
                                   , .TempTagEPC = Me.TempTagEPC _
                                   , .TempTagTID = Me.TempTagTID _
                                   , .TempTagInitDate = Me.TempTagInitDate _
                                   , .FirstName = Me.FirstName _
                                   , .LastName = Me.LastName _
                                   , .Status = Me.Status _
                                   , .TimeStamp = Me.TimeStamp _
                                   , .OnSite = Me.OnSite _
                                   , .GateScanTime = Me.GateScanTime _
                                   , .SentToCloud = Me.SentToCloud _
                                   , .CompanyName = Me.CompanyName _
                                   }
    End Function

    ''' <summary>
    ''' Returns a string value for the current item
    ''' </summary>
    ''' <returns>String value identifying the current item</returns>
    Public Overrides Function ToString() As String

        ' Dates use the current culture's format; a Nothing string prints as empty.
        Return String.Format("Rec ID:  {0}, Badge Type: {1}, EPC:  {2}, TID:  {3}, Init Date:  {4}, Temp EPC:  {5}, Temp TID:  {6}, Temp Init Date:  {7}, First Name: {8}, Last Name:  {9}, Status:  {10}, Time Stamp:  {11}, On Site: {12}, Gate Scan Time: {13}, Sent To Cloud: {14}, Company Name: {15}" _
                             , Me.RecID.ToString _
                             , Me.BadgeType.ToString _
                             , Me.TagEPC _
                             , Me.TagTID _
                             , Me.TagInitDate.ToString _
                             , Me.TempTagEPC _
                             , Me.TempTagTID _
                             , Me.TempTagInitDate.ToString _
                             , Me.FirstName _
                             , Me.LastName _
                             , Me.Status _
                             , Me.TimeStamp.ToString _
                             , Me.OnSite.ToString _
                             , Me.GateScanTime.ToString _
                             , Me.SentToCloud.ToString _
                             , Me.CompanyName _
                             )

    End Function

End Class
