Imports System.IO
Imports System.Threading
Imports Xunit

' ANDownloader.exe run as a process, as the programs that start it run it.
<Collection("PelronoNotes")>
Public Class DownloaderTests

    ''' <summary>
    ''' xUnit hands every class in the "PelronoNotes" collection the same fixture instance, so the
    ''' service process, the file server and the printed request lines are shared between these
    ''' tests.
    ''' </summary>
    Private ReadOnly GoFixture As PelronoNotesFixture

    Public Sub New(oFixture As PelronoNotesFixture)
        GoFixture = oFixture
    End Sub

    ''' <summary>
    ''' Splitting on sPart gives one more piece than there are matches, so "a-b-c" split on "-"
    ''' gives 3 pieces and a count of 2.
    ''' </summary>
    Private Shared Function Occurrences(sText As String, sPart As String) As Integer
        Return sText.Split({sPart}, StringSplitOptions.None).Length - 1
    End Function

    <Fact>
    Public Sub Download_WritesTheFile_ChecksItsSize_AndPostsStartThenDone()
        ' A new folder for each test keeps this run's log and downloaded file apart from every
        ' other run.
        Dim sAppData = GoFixture.NewAppData()
        Dim sTarget = Path.Combine(sAppData, "some.bin")

        ' Started without USERNAME, as some launchers do: the framework's user name is taken.
        Dim oRun = GoFixture.RunDownloader("/prj=demo /url=" & GoFixture.FileUrl & "some.bin /downdir=" & sTarget, sAppData, "USERNAME")

        Assert.True(oRun.WaitForExit(60000))
        Assert.Equal(PelronoNotesFixture.FileData, File.ReadAllBytes(sTarget))
        Dim sLog = File.ReadAllText(PelronoNotesFixture.LogOf(sAppData))
        ' 300000 is the length of FileData, which the file server sends for some.bin.
        Assert.Contains("File Downloaded is good, file size match :  300000 = 300000", sLog)
        Assert.DoesNotContain("Got an error", sLog)
        ' {0} takes the state code; the project "demo" arrives as DEMO, and the uuid is the GUID
        ' the fixture writes into the ini.
        Dim sStatus = "svc=apps&idx=NOTSET&adrs=127.0.0.1&prj=DEMO&acode=1000&scode={0}&uuid=" & PelronoNotesFixture.NotesGuid
        ' Posts reach the service asynchronously, so this polls until exactly one state-4 status
        ' has been printed.
        Assert.True(PelronoNotesFixture.WaitUntil(Function() GoFixture.Count(String.Format(sStatus, 4)) = 1))
        Dim oLines = GoFixture.Received()
        ' The state-1 line must come before the state-4 line: its index has to lie between 0 and
        ' one less than the state-4 index, and a missing state-1 line gives -1, which fails the
        ' range.
        Assert.InRange(oLines.FindIndex(Function(s) s.EndsWith(String.Format(sStatus, 1))), 0, oLines.FindIndex(Function(s) s.EndsWith(String.Format(sStatus, 4))) - 1)
    End Sub

    <Fact>
    Public Sub FailedDownloads_AreTriedThreeTimes_WithTheirStatus()
        ' Separate folders let each run's log be counted on its own.
        Dim sMissing = GoFixture.NewAppData(), sRefused = GoFixture.NewAppData(), sShort = GoFixture.NewAppData()

        ' The three programs run at the same time, and the 120-second wait leaves room for three
        ' attempts each.
        Dim oRuns = {
            GoFixture.RunDownloader("/prj=missing /url=" & GoFixture.FileUrl & "missing.bin /downdir=" & Path.Combine(sMissing, "missing.bin"), sMissing),
            GoFixture.RunDownloader("/prj=refused /url=http://127.0.0.1:" & PelronoNotesFixture.FreePort() & "/some.bin /downdir=" & Path.Combine(sRefused, "some.bin"), sRefused),
            GoFixture.RunDownloader("/prj=short /url=" & GoFixture.FileUrl & "short.bin /downdir=" & Path.Combine(sShort, "short.bin"), sShort)}

        For Each oRun In oRuns
            Assert.True(oRun.WaitForExit(120000))
        Next
        Assert.Equal(3, Occurrences(File.ReadAllText(PelronoNotesFixture.LogOf(sMissing)), "file note available at the central. (404)"))
        Assert.False(File.Exists(Path.Combine(sMissing, "missing.bin")))
        Assert.Equal(3, Occurrences(File.ReadAllText(PelronoNotesFixture.LogOf(sRefused)), "Got an error"))
        Dim sShortLog = File.ReadAllText(PelronoNotesFixture.LogOf(sShort))
        Assert.Equal(3, Occurrences(sShortLog, "File Downloaded is bad, file size mismatch :  150000 <> 300000"))
        Assert.DoesNotContain("file size match", sShortLog)
        ' Each kind of failure posts its own state once per attempt, 2 for the 404 and 30 for the
        ' refused connection; the trailing & keeps scode=2 from also matching scode=20.
        Assert.True(PelronoNotesFixture.WaitUntil(Function() GoFixture.Count("prj=MISSING&acode=1000&scode=2&") = 3 AndAlso GoFixture.Count("prj=REFUSED&acode=1000&scode=30&") = 3))
        ' A size mismatch never posts state 4.
        Assert.Equal(0, GoFixture.Count("prj=SHORT&acode=1000&scode=4&"))
    End Sub

    <Fact>
    Public Sub NoCommandInput_IsLogged_AfterAnOversizedLogIsDeleted_AndTheProgramEnds()
        Dim sAppData = GoFixture.NewAppData()
        Dim sLog = PelronoNotesFixture.LogOf(sAppData)
        Directory.CreateDirectory(Path.GetDirectoryName(sLog))
        ' More than 10000 characters of earlier text are enough for the run to treat the log as
        ' oversized.
        File.WriteAllText(sLog, "EARLIER RUN " & New String("x"c, 10000))

        ' With no arguments, the program has to end by itself within 30 seconds.
        Assert.True(GoFixture.RunDownloader("", sAppData).WaitForExit(30000))

        Dim sText = File.ReadAllText(sLog)
        Assert.Contains("No Command Input ---- Exiting", sText)
        ' The earlier text is gone, so the log was deleted and not appended to.
        Assert.DoesNotContain("EARLIER RUN", sText)
    End Sub

    Private Shared Function Tool(sName As String, sArgs As String) As Integer
        ' Standard output is read to its end before WaitForExit, so the child cannot block on a
        ' full pipe.
        Dim oRun = Process.Start(New ProcessStartInfo(sName, sArgs) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        oRun.StandardOutput.ReadToEnd()
        oRun.WaitForExit()
        Return oRun.ExitCode
    End Function

    Private Shared Function WindowShown() As Boolean
        ' xdotool search exits with 0 only when it finds a visible window with that title.
        Return Tool("xdotool", "search --onlyvisible --name ""SYRAFEN Downloader""") = 0
    End Function

    ' The icon is the panel's only one, at its right end.
    Private Shared Sub DoubleClickTrayIcon()
        ' %1 is the first window the search finds; the point 87,13 lies inside the 100 by 30 pixel
        ' panel near its right end, and button 1 is clicked twice with 80 ms between the clicks.
        Tool("xdotool", "search --name ^panel$ mousemove --window %1 87 13 click --repeat 2 --delay 80 1")
    End Sub

    ' Under Xvfb with a tray (trayer), and then a window manager (openbox) to minimize and close
    ' the window as a user does.
    <Fact>
    Public Sub TrayIcon_ShowsTheWindow_MinimizingHidesIt_AndTheUserClosesIt()
        Dim sAppData = GoFixture.NewAppData()
        Dim oTray = Process.Start("trayer", "--edge top --align right --widthtype pixel --width 100 --heighttype pixel --height 30")
        Dim oWindowManager As Process = Nothing
        Try
            ' slow.bin takes about 30 seconds (300 chunks of 1000 bytes, 100 ms apart), so the
            ' download is still running while the window is tested.
            Dim oRun = GoFixture.RunDownloader("/prj=tray /url=" & GoFixture.FileUrl & "slow.bin /downdir=" & Path.Combine(sAppData, "slow.bin"), sAppData)
            ' State 1 shows the download has begun while the window is still hidden.
            Assert.True(PelronoNotesFixture.WaitUntil(Function() GoFixture.Count("prj=TRAY&acode=1000&scode=1&") = 1))
            Assert.False(WindowShown())

            DoubleClickTrayIcon()
            Assert.True(PelronoNotesFixture.WaitUntil(AddressOf WindowShown))
            oWindowManager = Process.Start("openbox")
            ' The two seconds give openbox time to take charge of the window before it is
            ' minimized.
            Thread.Sleep(2000)
            Tool("xdotool", "search --onlyvisible --name ""SYRAFEN Downloader"" windowminimize")
            Assert.True(PelronoNotesFixture.WaitUntil(Function() Not WindowShown()))
            DoubleClickTrayIcon()
            Assert.True(PelronoNotesFixture.WaitUntil(AddressOf WindowShown))
            ' wmctrl -c closes the window the way the close button does.
            Tool("wmctrl", "-c ""SYRAFEN Downloader""")

            ' Closing the window ends the program before the slow download finishes.
            Assert.True(oRun.WaitForExit(30000))
            Assert.Contains("Closed by the user", File.ReadAllText(PelronoNotesFixture.LogOf(sAppData)))
            Assert.True(PelronoNotesFixture.WaitUntil(Function() GoFixture.Count("prj=TRAY&acode=1000&scode=11&") = 1))
        Finally
            ' Killing these in Finally keeps the tray and window manager from outliving a failed
            ' test and disturbing later ones.
            oTray.Kill()
            If oWindowManager IsNot Nothing Then oWindowManager.Kill()
        End Try
    End Sub

End Class
