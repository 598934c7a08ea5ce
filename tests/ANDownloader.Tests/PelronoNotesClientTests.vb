Imports System.IO
Imports Xunit

' The PelronoNotes client module, called in this process against the stand-in.
<Collection("PelronoNotes")>
Public Class PelronoNotesClientTests

    Private ReadOnly GoFixture As PelronoNotesFixture
    ''' <summary>
    ''' The fixture writes this GUID into the ini of every APPDATA folder, and the client reads it
    ''' as its uuid.
    ''' </summary>
    Private Const NotesGuid As String = PelronoNotesFixture.NotesGuid

    Public Sub New(oFixture As PelronoNotesFixture)
        GoFixture = oFixture
    End Sub

    ''' <summary>
    ''' True once exactly one printed request contains sText; a second match also fails.
    ''' </summary>
    Private Function Arrived(sText As String) As Boolean
        Return PelronoNotesFixture.WaitUntil(Function() GoFixture.Count(sText) = 1)
    End Function

    <Fact>
    Public Sub FnsReadIniNotes_ReadsAValue_AndGivesEmptyForAMissingKeyOrFile()
        Dim sIni = Path.Combine(GoFixture.AppData, "test.ini")
        ' The file has LF line endings, the same key under another section, a lower-case section
        ' and key, and spaces around the key and the value.
        File.WriteAllText(sIni, "[OTHER]" & vbLf & "IDName=wrong" & vbLf & "[config]" & vbLf & " idname = ROOM 12 " & vbLf)

        ' The backslash path resolves because the fixture sets MONO_IOMAP=all; the section and key
        ' match regardless of case, and the value comes back trimmed.
        Assert.Equal("ROOM 12", FnsReadIniNotes(sIni.Replace("/", "\"), "CONFIG", "IDName"))
        Assert.Equal("", FnsReadIniNotes(sIni, "CONFIG", "GUID"))
        Assert.Equal("", FnsReadIniNotes(sIni & ".missing", "CONFIG", "IDName"))
    End Sub

    <Fact>
    Public Sub Identity_ComesFromTheEnvironment_AndPelronoNotesIni()
        Assert.Equal(NotesGuid, GetPelronoNotesuuid())
        ' The computer and user names come from the environment in upper case ("testbox" becomes
        ' TESTBOX), and NOTSET fills the fourth part.
        Assert.Equal("_!0_127.0.0.1_!1_TESTBOX_!2_TESTER_!3_NOTSET_!4_", GetIdx())
    End Sub

    <Fact>
    Public Sub SubReadParmsNotes_TakesIDNameAndGuidFromAssystnotesIni()
        SubInitVarNotesSet()
        ' These globals are shared with the other tests, which expect idx=NOTSET, so they are
        ' saved here and restored in Finally.
        Dim sSaved = {GSNotesIDName, GSNotesGuid, GSNotesComputerName}
        File.WriteAllText(Path.Combine(GoFixture.AppData, "Syrafen Health Solutions", "PelronoNotes", "assystnotes.ini"), "[CONFIG]" & vbLf & "IDName=WARD7" & vbLf & "GUID=1234-abcd" & vbLf)
        Try
            SubReadParmsNotes()

            Assert.Equal("WARD7", GSNotesIDName)
            Assert.Equal("1234-abcd", GSNotesGuid)
        Finally
            GSNotesIDName = sSaved(0) : GSNotesGuid = sSaved(1) : GSNotesComputerName = sSaved(2)
        End Try
    End Sub

    <Fact>
    Public Sub InventoryItems_OfTheServerAndOfTheClient_AreReadBack()
        ' The True flag stores a client-side item under a separate key, so the same name and host
        ' read from the server side gives "", as the next line but one shows.
        Assert.Contains("update done", SendInvItem("DISK", "512GB", "SRV1"))
        Assert.Contains("update done", SendInvItem("PRINTER", "P-4", "SRV1", True))

        Assert.Equal("512GB", GetInvItem("DISK", "SRV1"))
        Assert.Equal("P-4", GetInvItem("PRINTER", "SRV1", True))
        Assert.Equal("", GetInvItem("PRINTER", "SRV1"))
        ' &, = and + in the name and value must be URL-encoded on the way out; the service decodes
        ' them, so the value comes back unchanged.
        Assert.Contains("update done", SendInvItem("R&D=1+1", "A&B=C+D", "SRV1"))
        Assert.Equal("A&B=C+D", GetInvItem("R&D=1+1", "SRV1"))
    End Sub

    <Fact>
    Public Sub Licences_AreRefused()
        ' The service answers "licence refused" to both requests, and the client gives "" for that
        ' answer.
        Assert.Equal("", GetLicense("PELRONONOTES"))
        Assert.Equal("", GetLicenseKey("PELRONONOTES"))
    End Sub

    <Fact>
    Public Sub LookUps_GiveTheStoreNumber_AndTheUuidLinkedToThisComputer()
        ' The fixture starts the service with TESTBOX=42, so this computer's store number is 42.
        Assert.Equal("42", GetStoreNum(""))
        ' The service returns the uuid last sent with this computer and user; a name it has never
        ' seen gives "".
        Assert.Equal(NotesGuid, GetLinkToIdx(""))
        Assert.Equal("", GetLinkToIdx("SOMEONE"))
    End Sub

    <Fact>
    Public Sub Statuses_ArriveWithTheirFields()
        PostState("inst", "PRJ1", 3, 7)
        PostState("inst", "PRJ2", 3, 8, "ward7", True)
        SubPostANMessage("PRJ3", 1000, 4)

        Assert.True(Arrived("prj=PRJ3"))
        Dim oLines = GoFixture.Received()
        Assert.Contains("updatedbsvc.asp svc=inst&idx=NOTSET&adrs=127.0.0.1&prj=PRJ1&acode=3&scode=7&uuid=" & NotesGuid, oLines)
        ' Passing a name and True sends that name upper-cased as idx and leaves the uuid empty.
        Assert.Contains("updatedbsvc.asp svc=inst&idx=WARD7&adrs=127.0.0.1&prj=PRJ2&acode=3&scode=8&uuid=", oLines)
        Assert.Contains("updatedbsvc.asp svc=apps&idx=NOTSET&adrs=127.0.0.1&prj=PRJ3&acode=1000&scode=4&uuid=" & NotesGuid, oLines)
    End Sub

    <Fact>
    Public Sub SubPostANMessage_SendsNothing_WithoutAProject_OrWithTheStateOutOfRange()
        SubPostANMessage("", 1000, 1)
        SubPostANMessage("NOTSENT", 0, 1)
        SubPostANMessage("NOTSENT", 10000, 1)
        ' LAST is posted after the refused calls, so once it arrives, the refused posts have had
        ' their chance to arrive too.
        SubPostANMessage("LAST", 1000, 1)

        Assert.True(Arrived("prj=LAST&"))
        Assert.Equal(0, GoFixture.Count("prj=NOTSENT") + GoFixture.Count("prj=&"))
    End Sub

    <Fact>
    Public Sub Posts_ReachServer2_WhenServer1IsDown()
        ' Only the service at server 2's address is running, so the client has to fall back to it;
        ' Finally puts server 1 back for the other tests.
        GoFixture.StartServer(2)
        Try
            Assert.Contains("update done", HttpPostPelronoNotes("updaterole.asp", "idx=X&role=R&rolev=V"))
            SubPostANMessage("FALLBACK", 1000, 5)

            Assert.True(Arrived("prj=FALLBACK&acode=1000&scode=5&"))
        Finally
            GoFixture.StartServer(1)
        End Try
    End Sub

    <Fact>
    Public Sub SetPelronoNotesRole_Arrives()
        Assert.Contains("update done", SetPelronoNotesRole("NURSE", "WARD7"))

        ' Role posts carry the full idx from GetIdx, not NOTSET as the status posts do.
        Assert.Contains("updaterole.asp idx=" & GetIdx() & "&role=NURSE&rolev=WARD7&uuid=" & NotesGuid, GoFixture.Received())
    End Sub

End Class
