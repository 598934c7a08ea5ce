Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Threading
Imports Xunit

''' <summary>
''' What the tests share: the environment that Windows gives the program (USERNAME, COMPUTERNAME,
''' an APPDATA folder holding PelronoNotes.ini), the PelronoNotes service stand-in at the address
''' of server 1, and a small file server on 127.0.0.1.
''' </summary>
Public Class PelronoNotesFixture
    Implements IDisposable

    Public Const NotesGuid As String = "5c1d7e2a-0b7f-4c43-9d35-16a3e0c2b001"
    Public Shared ReadOnly FileData As Byte() = Enumerable.Range(0, 300000).Select(Function(i) CByte((i * 7) Mod 251)).ToArray()
    Public ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly AppData As String
    Public ReadOnly FileUrl As String
    Private ReadOnly GoLines As New List(Of String)
    Private ReadOnly GoFiles As New HttpListener()
    Private GoServer As Process

    Public Sub New()
        AppData = NewAppData()
        Environment.SetEnvironmentVariable("APPDATA", AppData)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", AppData)
        Environment.SetEnvironmentVariable("USERNAME", "tester")
        Environment.SetEnvironmentVariable("COMPUTERNAME", "testbox")
        Environment.SetEnvironmentVariable("MONO_IOMAP", "all")
        ' The program reads its two servers from its own config, as the tests read theirs.
        File.Copy(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, Path.Combine(Folder, "ANDownloader.exe.config"), True)
        StartServer(1)

        FileUrl = "http://127.0.0.1:" & FreePort() & "/"
        GoFiles.Prefixes.Add(FileUrl)
        GoFiles.Start()
        Call New Thread(AddressOf ServeFiles) With {.IsBackground = True}.Start()
    End Sub

    ' A folder to stand for APPDATA, holding PelronoNotes.ini with NotesGuid.
    Public Function NewAppData() As String
        Dim sFolder = Path.Combine(Path.GetTempPath(), "andownloader-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(sFolder, "Syrafen Health Solutions", "PelronoNotes"))
        File.WriteAllText(Path.Combine(sFolder, "Syrafen Health Solutions", "PelronoNotes", "PelronoNotes.ini"), "[CONFIG]" & vbLf & "GUID=" & NotesGuid & vbLf)
        Return sFolder
    End Function

    Public Shared Function LogOf(sAppData As String) As String
        Return Path.Combine(sAppData, "Syrafen Health Solutions", "PelronoNotes", "Log", "An-Downloader.Log")
    End Function

    Public Shared Function FreePort() As Integer
        Dim oListener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        FreePort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
    End Function

    ' Runs ANDownloader.exe as its users do, with ApplicationData at sAppData, and without the
    ' environment variable sUnset if one is named.
    Public Function RunDownloader(sArgs As String, sAppData As String, Optional sUnset As String = Nothing) As Process
        Dim oStart As New ProcessStartInfo("mono", "ANDownloader.exe " & sArgs) With {.UseShellExecute = False, .WorkingDirectory = Folder}
        oStart.EnvironmentVariables("APPDATA") = sAppData
        oStart.EnvironmentVariables("XDG_CONFIG_HOME") = sAppData
        If sUnset IsNot Nothing Then oStart.EnvironmentVariables.Remove(sUnset)
        ' Xvfb may refuse programs that open the display at the same moment, so the next start
        ' waits for this one's first log line, which it writes once its window is made.
        Dim oRun = Process.Start(oStart)
        WaitUntil(Function() File.Exists(LogOf(sAppData)) OrElse oRun.HasExited)
        Return oRun
    End Function

    ' Starts the stand-in at the address of server 1 or 2 of the settings, in place of the one running.
    Public Sub StartServer(iServer As Integer)
        StopServer()
        GoServer = Process.Start(New ProcessStartInfo("mono", "PelronoNotesServer.exe " & ConfigurationManager.AppSettings("PelronoNotesServer" & iServer) & " TESTBOX=42") With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Folder})
        AddHandler GoServer.OutputDataReceived, Sub(sender, e)
                                                    If e.Data IsNot Nothing Then SyncLock GoLines : GoLines.Add(e.Data) : End SyncLock
                                                End Sub
        GoServer.BeginOutputReadLine()
        Assert.True(WaitUntil(Function() Count("listening") > 0))
        SyncLock GoLines : GoLines.Clear() : End SyncLock
    End Sub

    Public Sub StopServer()
        If GoServer IsNot Nothing Then GoServer.Kill() : GoServer.WaitForExit()
    End Sub

    ' The lines that the stand-in printed, one a request.
    Public Function Received() As List(Of String)
        SyncLock GoLines
            Return New List(Of String)(GoLines)
        End SyncLock
    End Function

    Public Function Count(sText As String) As Integer
        Return Received().Where(Function(s) s.Contains(sText)).Count()
    End Function

    Public Shared Function WaitUntil(oCondition As Func(Of Boolean), Optional iSeconds As Integer = 10) As Boolean
        Dim oEnd = Now.AddSeconds(iSeconds)
        Do Until oCondition() OrElse Now > oEnd
            Thread.Sleep(100)
        Loop
        Return oCondition()
    End Function

    ' some.bin is FileData; HEAD of short.bin gives its full size but GET sends half; slow.bin
    ' comes 1000 bytes each 100 ms; anything else is 404.
    Private Sub ServeFiles()
        Do
            Dim oContext = GoFiles.GetContext()
            ThreadPool.QueueUserWorkItem(Sub()
                                             Dim sName = oContext.Request.Url.AbsolutePath
                                             Try
                                                 If sName <> "/some.bin" AndAlso sName <> "/short.bin" AndAlso sName <> "/slow.bin" Then
                                                     oContext.Response.StatusCode = 404
                                                 ElseIf oContext.Request.HttpMethod = "HEAD" Then
                                                     oContext.Response.ContentLength64 = FileData.Length
                                                 Else
                                                     Dim iLength = If(sName = "/short.bin", FileData.Length \ 2, FileData.Length)
                                                     oContext.Response.ContentLength64 = iLength
                                                     For i = 0 To iLength - 1 Step 1000
                                                         oContext.Response.OutputStream.Write(FileData, i, Math.Min(1000, iLength - i))
                                                         If sName = "/slow.bin" Then Thread.Sleep(100)
                                                     Next
                                                 End If
                                                 oContext.Response.Close()
                                             Catch ex As HttpListenerException ' the program went away during slow.bin
                                             End Try
                                         End Sub)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopServer()
        GoFiles.Close()
    End Sub

End Class

<CollectionDefinition("PelronoNotes")>
Public Class PelronoNotesCollection
    Implements ICollectionFixture(Of PelronoNotesFixture)
End Class
