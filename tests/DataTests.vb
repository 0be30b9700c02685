''' <summary>
''' StationMaster, StationStatus, Location and StationInfo bookkeeping, CoreMessage error flags and
''' the list replies' counts.
''' </summary>
Public Class DataTests

    <Fact>
    Public Sub StationMaster_NormalisesTheIPAddress_AndComparesAllButCreationDate()
        ' The address is passed fully written out, so the next check shows that the constructor
        ' stores the compressed form.
        Dim Station As New StationMaster("DOCK-01", "Dock", "0:0:0:0:0:0:0:1") With {.ActivationKey = "k", .CreationDate = DateTime.Now}
        Assert.Equal("::1", Station.IPAddress)
        Dim Same As New StationMaster("DOCK-01", "Dock", "::1") With {.ActivationKey = "k"}
        ' Same has no CreationDate while Station has one, yet = holds, so equality leaves
        ' CreationDate out.
        Assert.True(Station = Same)
        ' AuthToken does take part in equality: setting it on one side alone makes <> true.
        Same.AuthToken = "t"
        Assert.True(Station <> Same)
        ' An octet above 255 makes the address invalid, and the setter stores Nothing instead of
        ' throwing or keeping the text.
        Same.IPAddress = "10.0.0.300"
        Assert.Null(Same.IPAddress)
    End Sub

    <Fact>
    Public Sub StationStatus_AndLocation_CompareEveryField()
        Dim Status As New StationStatus(TimeSpan.FromMinutes(1), True, False)
        Assert.True(Status.IsOnLine)
        Dim Copy As New StationStatus()
        ' Copy takes over the fields that = compares, so the two are equal until UpTime is changed
        ' below.
        Copy.Copy(Status)
        Assert.True(Status = Copy)
        Copy.UpTime = TimeSpan.FromMinutes(2)
        Assert.True(Status <> Copy)
        ' Reset returns the status to its default state, which is checked by comparing ToString
        ' with a new instance.
        Copy.Reset()
        Assert.Equal(New StationStatus().ToString(), Copy.ToString())
        Dim Time As DateTime = DateTime.Now
        Dim Loc As New Location(1, "EPC", "TID", "WH1", "A01", "B01", "Active", Time)
        Assert.True(Loc = New Location(1, "EPC", "TID", "WH1", "A01", "B01", "Active", Time))
        ' The two locations differ only in the bay, and that is enough to make them unequal.
        Assert.True(Loc <> New Location(1, "EPC", "TID", "WH1", "A01", "B02", "Active", Time))
    End Sub

    <Fact>
    Public Sub StationInfo_LogsOnAndOff()
        Dim Info As New StationInfo(New StationMaster("DOCK-01", "Dock", "127.0.0.1"), New StationStatus())
        Info.StationLoggedOn()
        Assert.True(Info.IsOnLine)
        ' StationLoggedOn stamps LoggedOn and LastTxTime with one and the same time value.
        Assert.Equal(Info.LoggedOn, Info.LastTxTime)
        Info.LogTransaction("LogObservation")
        Assert.Equal("LogObservation", Info.LastTransaction)
        Info.StationLoggedOff()
        Assert.False(Info.IsOnLine)
        ' StationLoggedOff records its own name as the last transaction, replacing the one logged
        ' before it.
        Assert.Equal("StationLoggedOff", Info.LastTransaction)
        ' A StationInfo built with no status reports off line instead of failing.
        Assert.False(New StationInfo(Info.StnMaster, Nothing).IsOnLine)
    End Sub

    <Fact>
    Public Sub CoreMessage_TellsErrorsFromTransmissionErrors()
        Dim Reply As New CoreResponse(ErrorCode.NotFound, "none")
        Assert.True(Reply.IsError)
        ' NotFound is an error reply from the service, not a transmission error.
        Assert.False(Reply.IsTxError)
        Reply.SetError(ErrorCode.ServerFault, "down")
        ' ServerFault counts as a transmission error, and SetError overwrites the earlier code and
        ' message.
        Assert.True(Reply.IsTxError)
        Reply.ClearError()
        Assert.False(Reply.IsError)
        Assert.Equal("", Reply.ErrMsg)
        ' AntennaMaster carries the same error flags, and NoResponse also counts as a transmission
        ' error.
        Assert.True(New AntennaMaster(ErrorCode.NoResponse, "x").IsTxError)
    End Sub

    <Fact>
    Public Sub ListReplies_CountTheirLists()
        Assert.Equal(2, New HighjumpToGalaxyTrackResponse(New List(Of HighjumpToGalaxyTrack) From {New HighjumpToGalaxyTrack, New HighjumpToGalaxyTrack}).NumberOfHJ_To_GlxyTrk())
        ' A list set to Nothing counts as zero instead of throwing.
        Assert.Equal(0, New HighjumpToGalaxyTrackResponse With {.lstHJ_To_GlxyTrk = Nothing}.NumberOfHJ_To_GlxyTrk())
        Assert.Equal(1, New GalaxyTrackToHighjumpResponse(New List(Of GalaxyTrackToHighjump) From {New GalaxyTrackToHighjump}).NumberOfHJ_To_GlxyTrk())
        Assert.Equal(0, New PeopleListResponse(ErrorCode.NotFound, "none").NumberOfEmployees())
        Dim People As New List(Of Personnel) From {New Personnel With {.FirstName = "Ann"}}
        Dim Reply As New PeopleListResponse(People)
        ' Clearing the caller's list afterwards leaves the reply's count at one, so the reply
        ' keeps its own list.
        People.Clear()
        Assert.Equal(1, Reply.NumberOfEmployees())
        Assert.Equal(Reply.People(0).ToString(), Reply.People(0).Clone().ToString())
    End Sub

    <Fact>
    Public Sub AuthResponse_KeepsTheStationType_ThroughTheSerializer()
        ' The serializer round trip has to keep the station type, which ToString prints next to
        ' the token.
        Dim Auth As CoreAuthResponse = RoundTrip(New CoreAuthResponse("T1", 4, "Dock", 0, 0, 0))
        Assert.Equal("AuthToken: T1, StationType: Dock", Auth.ToString())
    End Sub

    Private Shared Function RoundTrip(Of T)(Value As T) As T
        Dim Serializer As New System.Runtime.Serialization.DataContractSerializer(GetType(T))
        Using Stream As New System.IO.MemoryStream()
            Serializer.WriteObject(Stream, Value)
            ' WriteObject leaves the stream at its end; without this rewind, ReadObject would find
            ' nothing to read.
            Stream.Position = 0
            Return DirectCast(Serializer.ReadObject(Stream), T)
        End Using
    End Function

End Class
