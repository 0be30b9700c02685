' Checks how Observation and ObservationLocation turn the EPC text they are given into a parsed
' tag, how they keep EPCData and TagId in step, and how TagAsString, RFIDTag, the observation type
' names and Clone behave. TagObservationStoreTests then exercises the on-disk queue of
' observations, using a private temporary folder for each test. One test opens a second store
' instance on the same folder, and another writes a damaged file that only CleanUp clears. The
' store tests build their observations through StationTests.NewObservation.
Imports System.IO
Imports GalaxyTrack.Pridanor.TagStructure

''' <summary>
''' Observation and ObservationLocation: EPCData and TagId in step, TagAsString, RFIDTag, type
''' names both ways, Clone.
''' </summary>
Public Class ObservationTests

    ''' <summary>
    ''' Unspaced hex texts that the parsed tags below must print through GetHexStringFull.
    ''' </summary>
    Private Const EPC96 As String = "3034257BF7194E4000001A85"
    Private Const EPC128 As String = "E28011052000744BC2E10A1B2C3D4E5F"

    <Fact>
    Public Sub EPCData_WithWhitespace_ParsesTheTag_AndKeepsTheCallersText()
        ' Spaces and a tab inside the EPC text are ignored when parsing, while EPCData still
        ' returns the text exactly as it was given.
        Dim Obs As New Observation(DateTime.Now, " E280 1105 2000 744B" & vbTab & "C2E1 0A1B 2C3D 4E5F ", 1, Observation.ObservationType.Visibility, "u", "DOCK-01", 0, "TID1")
        Assert.Equal(EPC128, Obs.TagId.GetHexStringFull())
        Assert.StartsWith(" E280", Obs.EPCData)
        ' A parsed tag is shown as a raw EPC URN that carries its bit length, here 128.
        Assert.Equal("urn:epc:raw:128.x" & EPC128, Obs.TagAsString)
        Assert.IsType(Of LicensePlateTag128)(Obs.RFIDTag)
        ' A 96-bit tag still parses, but on Observation RFIDTag is only given for the 128-bit kind
        ' checked above.
        Obs.EPCData = EPC96
        Assert.Null(Obs.RFIDTag)
        ' Text that isn't hex leaves TagId as Nothing, and TagAsString falls back to the raw text.
        Obs.EPCData = "not hex"
        Assert.Null(Obs.TagId)
        Assert.Equal("not hex", Obs.TagAsString)
        ' An empty string is stored as Nothing.
        Obs.EPCData = ""
        Assert.Null(Obs.EPCData)
    End Sub

    <Fact>
    Public Sub TagId_ReplacesEPCData_AndNothingClearsBoth()
        ' A throwaway Observation parses the spaced text, which gives an encoding to pass to the
        ' TagId constructor.
        Dim Tag As RenleTro.RFID.EPCglobal.TDS.EPCEncoding = New Observation With {.EPCData = "3034 257B F719 4E40 0000 1A85"}.TagId
        Dim Obs As New Observation(DateTime.Now, Tag, 3, Observation.ObservationType.ItemAdded)
        ' When built from a TagId, EPCData is the unspaced hex of the tag.
        Assert.Equal(EPC96, Obs.EPCData)
        Assert.Equal(3, Obs.Antenna)
        ' Setting TagId to Nothing clears EPCData too, so the two never disagree.
        Obs.TagId = Nothing
        Assert.Null(Obs.EPCData)
    End Sub

    <Fact>
    Public Sub ObservationTypeNames_GoBothWays()
        For Each ObsType As Observation.ObservationType In [Enum].GetValues(GetType(Observation.ObservationType))
            Dim Obs As New Observation
            Obs.SetObsType(Observation.ObservationTypeToString(ObsType))
            Assert.Equal(ObsType, Obs.ObsType)
        Next
        For Each ObsType As ObservationLocation.ObservationType In [Enum].GetValues(GetType(ObservationLocation.ObservationType))
            Dim Init As New ObservationLocation
            Init.SetObsType(ObservationLocation.ObservationTypeToString(ObsType))
            Assert.Equal(ObsType, Init.ObsType)
        Next
        ' Deactivate is set first, so the check shows that an unknown name overwrites the type
        ' with Unknown rather than leaving the old one.
        Dim Unknown As New Observation With {.ObsType = Observation.ObservationType.Deactivate}
        Unknown.SetObsType("Deactivated")
        Assert.Equal(Observation.ObservationType.Unknown, Unknown.ObsType)
    End Sub

    <Fact>
    Public Sub Clone_CopiesEveryMember_AndKeepsTheRawText()
        Dim Obs As New Observation(DateTime.Now, "3034 257B F719 4E40 0000 1A85", 2, Observation.ObservationType.ItemLoaded, "u", "DOCK-01", 4, "TID1") With {.ErrorCode = 7, .Code1 = "c"}
        Dim Copy As Observation = Obs.Clone()
        Assert.Equal(Obs.ToString(), Copy.ToString())
        ' Clone shares the same TagId object rather than parsing the text again.
        Assert.Same(Obs.TagId, Copy.TagId)
        Assert.Equal(Obs.UserId, Copy.UserId)
        Dim Init As New ObservationLocation(DateTime.Now, "3034 257B F719 4E40 0000 1A85", "DOCK-01", ObservationLocation.ObservationType.ItemAdded, 2, -61, "TID1", "u")
        Assert.Equal(Init.ToString(), Init.Clone().ToString())
    End Sub

    <Fact>
    Public Sub ObservationLocation_EPCData_KeepsTheTextAndGivesABayTag()
        Dim Init As New ObservationLocation(DateTime.Now, "3034 257B F719 4E40 0000 1A85", "DOCK-01", ObservationLocation.ObservationType.Initialize, 1, -60, "u")
        ' EPCData keeps the spaced text, while RFIDTag and TagAsString work from the parsed 96-bit
        ' tag.
        Assert.Equal("3034 257B F719 4E40 0000 1A85", Init.EPCData)
        Assert.Equal(EPC96, Init.RFIDTag.GetHexStringFull())
        Assert.Equal("urn:epc:raw:96.x" & EPC96, Init.TagAsString)
        ' On this type the 128-bit text gives no RFIDTag, which is the reverse of Observation,
        ' though EPCData still keeps the text.
        Init.EPCData = EPC128
        Assert.Null(Init.RFIDTag)
        Assert.Equal(EPC128, Init.EPCData)
        Init.EPCData = Nothing
        Assert.Null(Init.TagId)
    End Sub

End Class

''' <summary>
''' The offline store of a station: oldest first, remove, kept for a new instance, CleanUp.
''' </summary>
Public Class TagObservationStoreTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own empty folder, and
    ''' Dispose deletes it with its contents.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    <Fact>
    Public Sub GivesTheOldestFirst_AndKeepsThemForANewInstance()
        Dim Store As New TagObservationStore(Folder)
        Assert.True(Store.IsEmpty())
        Store.PersistObservation(StationTests.NewObservation("3034257BF7194E4000005001"))
        Store.PersistObservation(StationTests.NewObservation("3034257BF7194E4000005002"))
        Dim Address As Integer, Obs As Observation = Nothing
        ' GetNextObservation hands back the oldest stored observation with its address, and
        ' RemoveObservation with that address takes it off the store.
        Assert.True(Store.GetNextObservation(Address, Obs))
        Assert.Equal("3034257BF7194E4000005001", Obs.EPCData)
        ' An observation read back from disk has its tag parsed again from the stored text.
        Assert.NotNull(Obs.TagId)
        Store.RemoveObservation(Address)
        ' A second instance on the same folder sees only what is left on disk.
        Dim Reopened As New TagObservationStore(Folder)
        Assert.True(Reopened.GetNextObservation(Address, Obs))
        Assert.Equal("3034257BF7194E4000005002", Obs.EPCData)
        Reopened.RemoveObservation(Address)
        ' The first instance reports empty after the second one removed the last entry, so IsEmpty
        ' follows the folder.
        Assert.True(Store.IsEmpty())
        Assert.False(Store.GetNextObservation(Address, Obs))
    End Sub

    <Fact>
    Public Sub CleanUp_DropsWhatCantBeReadBack()
        Dim Store As New TagObservationStore(Folder)
        Store.PersistObservation(StationTests.NewObservation("3034257BF7194E4000005003"))
        ' A truncated file in the store makes GetNextObservation fail even though a good entry
        ' exists, until CleanUp drops the unreadable file.
        File.WriteAllText(Path.Combine(Folder, "0.obs"), "<Observation>torn")
        Dim Address As Integer, Obs As Observation = Nothing
        Assert.False(Store.GetNextObservation(Address, Obs))
        Store.CleanUp()
        Assert.True(Store.GetNextObservation(Address, Obs))
        Assert.Equal("3034257BF7194E4000005003", Obs.EPCData)
    End Sub

End Class
