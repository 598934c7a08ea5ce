' Downloads one file named on the program's command line while the window stays hidden behind a
' tray icon. Load hides the form and starts the asynchronous SubDoWork. SubDoWork reads /prj=,
' /prjtype=, /url= and /downdir= with FnGetSParmValue. It then makes up to three HEAD-then-GET
' attempts and checks the written file's size against Content-Length. Progress goes to the tray
' tooltip, Label1 and ProgressBar1, and steps and errors are appended to a log through
' SubWriteInLog. The project and log fields are shared with the close handlers, and SubDoWork ends
' by disposing the form.
Option Compare Text

Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http

Public Class ANDownloader

    ' Declare Global Variable 
    Dim GsProject As String
    ''' <summary>
    ''' Set at the start of SubDoWork; the Disposed and FormClosed handlers write to this path, so
    ''' they depend on SubDoWork having run first.
    ''' </summary>
    Dim GSLogFilename As String

    WithEvents BW As New BackgroundWorker()

    ''' <summary>
    ''' Brings the hidden window back from the tray and hides the icon, the reverse of what the
    ''' Resize handler does on minimize.
    ''' </summary>
    Private Sub NotifyIcon1_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon1.MouseDoubleClick
        Try
            Me.Visible = True
            Me.WindowState = FormWindowState.Normal
            NotifyIcon1.Visible = False

        Catch ex As Exception
        End Try
    End Sub

    Private Sub ANDownloader_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Load returns as soon as SubDoWork reaches its first Await, so the form finishes loading
        ' with only the tray icon showing.
        Me.Visible = False
        Me.NotifyIcon1.Visible = True
        SubDoWork(Environment.CommandLine)
    End Sub

    Private Sub ANDownloader_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Try
            If Me.WindowState = FormWindowState.Minimized Then
                Me.Visible = False
                NotifyIcon1.Visible = True
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Doit_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs) Handles BW.ProgressChanged
        ProgressBar1.Value = e.ProgressPercentage
    End Sub

    ' --------------------------------------------------------------------------------------
    ' Function, FnGetSParmValue ( LsParm As variant, LSSearchValue as variant ) as string
    ' --------------------------------------------------------------------------------------
    ' Purpose: Function evaluate expression given to the function and return the string
    '          of given characters after the location of the value to seaarch
    '          Compare method is text. case unsenitive.

    Private Function FnGetSParmValue(LsParm, LSSearchValue) As String

        Dim LSPaddedSearchValue As String

        Dim LiStart As Integer
        Dim LiEnd As Integer

        Dim LvResult As String

        ' The padded key is appended to the command line so InStr always finds a match and a
        ' trailing " /" marks the end of the last parameter.
        LSPaddedSearchValue = " " & LSSearchValue & " "

        LvResult = ""

        FnGetSParmValue = Mid(Mid(LsParm & LSPaddedSearchValue, InStr(LsParm & LSPaddedSearchValue, LSSearchValue, CompareMethod.Text) + Len(LSSearchValue)), 1, InStr(Mid(LsParm & LSPaddedSearchValue, InStr(LsParm & LSPaddedSearchValue, LSSearchValue, CompareMethod.Text) + Len(LSSearchValue)), " ", CompareMethod.Text) - 1)

        ' If the key is absent from LsParm, the match is the appended copy and LiStart points past
        ' the real command line.
        LiStart = InStr(LsParm & LSPaddedSearchValue, LSSearchValue, CompareMethod.Text) + Len(LSSearchValue)
        ' The value runs to the next " /", so it cannot itself contain " /". For "app /prj=abc
        ' /url=x" with "/prj=", LiStart lands on "a" and LiEnd on the space before "/url=", giving
        ' "abc"; for "/url=", the appended " /url= " supplies the end, giving "x".
        LiEnd = InStr(LiStart, LsParm & LSPaddedSearchValue, " /", CompareMethod.Text)

        ' For a missing key, the appended text after LiStart ends in a plain space, so LiEnd is 0
        ' and the empty result is kept.
        If LiStart < LiEnd Then
            LvResult = Mid(LsParm, LiStart, LiEnd - LiStart)

        End If

        FnGetSParmValue = LvResult

    End Function

    ' --------------------------------------------------------------------------------------
    ' Sub, SubWriteInLog ( PSLogFile As String, PSMessage As String )
    ' --------------------------------------------------------------------------------------
    ' Purpose: Append one time-stamped line to the log file, creating the log's folder when
    '          it is missing.

    Private Sub SubWriteInLog(PSLogFile As String, PSMessage As String)

        Directory.CreateDirectory(Path.GetDirectoryName(PSLogFile))
        File.AppendAllText(PSLogFile, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & PSMessage & vbCrLf)

    End Sub

    Private Sub ANDownloader_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
    End Sub

    Private Sub ANDownloader_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' Runs when the form is disposed, including the Me.Dispose at the end of SubDoWork.
        SubWriteInLog(GSLogFilename, "Closing")
    End Sub

    Private Sub ANDownloader_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        Select Case e.CloseReason

            Case CloseReason.ApplicationExitCall
            Case CloseReason.FormOwnerClosing
            Case CloseReason.MdiFormClosing
            Case CloseReason.None
            Case CloseReason.TaskManagerClosing
            Case CloseReason.UserClosing
            Case CloseReason.WindowsShutDown
        End Select
    End Sub

    Private Sub ANDownloader_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Reports with code 11 and logs, then End terminates the process at once.
        SubPostANMessage(GsProject, 1000, 11)
        SubWriteInLog(GSLogFilename, "Closed by the user")
        End
    End Sub

#Region "ASYNC MAIN PRCESSING RUNNING"

    ''' <summary>
    ''' Started from Load on the UI thread. Each Await resumes there, and the wait between attempts
    ''' leaves the window free.
    ''' </summary>
    Private Async Sub SubDoWork(PSCommandLine As String)

        Dim LsDownLoadURL As String
        Dim LsDownLoadDir As String

        GsProject = UCase(FnGetSParmValue(PSCommandLine, "/prj="))
        Dim LsProjectType = FnGetSParmValue(PSCommandLine, "/prjtype=")
        LsDownLoadURL = FnGetSParmValue(PSCommandLine, "/url=")
        LsDownLoadDir = FnGetSParmValue(PSCommandLine, "/downdir=")
        ' Quotes are stripped so a quoted path containing spaces can be opened as a file.
        LsDownLoadDir = LsDownLoadDir.Replace("""", "")

        GSLogFilename = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\Syrafen Health Solutions\PelronoNotes\Log\An-Downloader.Log"

        Dim myLogname = New System.IO.FileInfo(GSLogFilename)
        If myLogname.Exists Then
            ' Once the log exceeds 10000 bytes it is deleted at startup, so it starts again empty
            ' instead of growing without bound.
            If myLogname.Length > 10000 Then
                My.Computer.FileSystem.DeleteFile(GSLogFilename)
            End If
        End If

        ' With none of the four keys on the command line, the run logs that fact and goes straight
        ' to disposing the form.
        If GsProject = "" And LsProjectType = "" And LsDownLoadURL = "" And LsDownLoadDir = "" Then
            SubWriteInLog(GSLogFilename, "No Command Input ---- Exiting")
            GoTo ExitPRG
        End If

        If LsProjectType = "" Then
            LsProjectType = "APPS"
        End If

        ' Log file in the user's application data directory. Keep all the user command and errors generated in it

        SubWriteInLog(GSLogFilename, "Input Command :  " & Mid(PSCommandLine, IIf(InStr(PSCommandLine, """ ", CompareMethod.Text), InStr(PSCommandLine, """ ", CompareMethod.Text) + 2, 1)))

        Dim LOFileInfo As FileInfo
        Dim LNAFileSize As Long

        Dim LsFileNameonly As String

        ' LsDownLoadDir is the full target file path; only its file name is shown in the label and
        ' tooltip.
        LsFileNameonly = Path.GetFileName(LsDownLoadDir)

        Dim LiCounterRetry As Integer
        Dim LNASizeDownload As Long
        Dim LNDDownLoadSize As Long
        ' At most three passes: the counter drops after each unsuccessful pass and the loop stops
        ' at 0, while a verified download leaves immediately.
        LiCounterRetry = 3
        Do
            LNASizeDownload = 0
            ' Initialize the user display 
            Label1.BeginInvoke(Sub() Label1.Text = "Downloading " & LsFileNameonly)


            Dim LoHttpClient As HttpClient = New HttpClient
            Try
                ' A HEAD request first obtains Content-Length; when it is missing, nothing is
                ' downloaded and the pass counts as failed.
                Dim httpRequest As HttpRequestMessage = New HttpRequestMessage(HttpMethod.Head, LsDownLoadURL)
                Dim httpResponce = Await LoHttpClient.SendAsync(httpRequest)
                If httpResponce.IsSuccessStatusCode Then

                    Dim TLFileSize = httpResponce.Content.Headers.ContentLength
                    If TLFileSize.HasValue Then

                        ' Set variables for download process
                        ' Open the stream from location to download now.
                        Using TLStream As Stream = Await LoHttpClient.GetStreamAsync(LsDownLoadURL)

                            ' FileMode.Create truncates any file left by an earlier pass, so each
                            ' retry starts from an empty file.
                            Using destinationStream As FileStream = New FileStream(LsDownLoadDir, FileMode.Create)
                                LNASizeDownload = TLFileSize

                                SubWriteInLog(GSLogFilename, "File size to download is :  " & LNASizeDownload)
                                LNDDownLoadSize = 0

                                ' VB array bounds are inclusive, so this buffer holds 1025 bytes.
                                Dim buffer(1024) As Byte
                                Dim length As Integer

                                SubWriteInLog(GSLogFilename, "Starting Download Process :  " & Now.ToString("HH:mm:ss"))
                                SubPostANMessage(GsProject, 1000, 1)

                                Do While LNDDownLoadSize < LNASizeDownload
                                    ' Each read requests at most the bytes still expected, so no
                                    ' more than Content-Length is written. With 2000 expected and
                                    ' 1025 done, the next read asks for 975.
                                    length = Await TLStream.ReadAsync(buffer, 0, CInt(Math.Min(buffer.Length, LNASizeDownload - LNDDownLoadSize)))
                                    If length = 0 Then Exit Do 'stream ended before the expected size
                                    Await destinationStream.WriteAsync(buffer, 0, length)

                                    LNDDownLoadSize += length

                                    Dim progressPercentage As Integer
                                    ' The Double result is rounded when assigned to the Integer,
                                    ' so 512 of 2048 bytes gives 25.
                                    progressPercentage = (LNDDownLoadSize / LNASizeDownload * 100)
                                    Dim LsTrayText As String = "Downloading " & LsFileNameonly & " " & String.Format("{0:F0}%", progressPercentage)
                                    ' The tooltip text is cut to 63 characters, so with a long
                                    ' file name the percentage at the end is the part dropped.
                                    If LsTrayText.Length > 63 Then LsTrayText = LsTrayText.Substring(0, 63)
                                    NotifyIcon1.Text = LsTrayText

                                    ' Update user display 
                                    My.Application.DoEvents()
                                    ' Already on the UI thread, BeginInvoke only queues the
                                    ' update; the DoEvents call above lets queued updates and user
                                    ' input run during the loop.
                                    Label1.BeginInvoke(Sub() ProgressBar1.Value = progressPercentage)

                                Loop
                            End Using
                        End Using

                        SubWriteInLog(GSLogFilename, "End of download process :  " & Now.ToString("HH:mm:ss"))

                        Try
                            LOFileInfo = New System.IO.FileInfo(LsDownLoadDir)
                            ' If the size cannot be read, LNAFileSize keeps the value it already
                            ' had.
                            LNAFileSize = LOFileInfo.Length
                        Catch ex As Exception
                        End Try

                        ' An empty file is only logged; like a size mismatch, the pass then falls
                        ' through to the wait and another attempt.
                        If LNAFileSize = 0 Then
                            SubWriteInLog(GSLogFilename, "File size on disk after download :  " & LNAFileSize)

                        Else
                            If LNAFileSize = LNASizeDownload Then
                                SubWriteInLog(GSLogFilename, "File Downloaded is good, file size match :  " & LNAFileSize & " = " & LNASizeDownload)
                                SubWriteInLog(GSLogFilename, "File size on disk after download :  " & LNAFileSize)
                                SubPostANMessage(GsProject, 1000, 4)

                                ' Only a size match leaves the loop without the 10-second wait.
                                Exit Do 'file correct exit loop
                            Else
                                SubWriteInLog(GSLogFilename, "File Downloaded is bad, file size mismatch :  " & LNAFileSize & " <> " & LNASizeDownload)
                                SubWriteInLog(GSLogFilename, "Restarting Download Process again :  " & Now.ToString("HH:mm:ss") & " ")
                                'file size mismatch, try again
                            End If
                        End If

                    Else
                        SubWriteInLog(GSLogFilename, "Cannot get the file size to download.")
                        SubPostANMessage(GsProject, 1000, 5)

                    End If

                Else
                    SubPostANMessage(GsProject, 1000, 2)
                    SubWriteInLog(GSLogFilename, "file note available at the central. (" & httpResponce.StatusCode & ")")

                End If

            Catch Ex As Exception
                ' Any network, file or stream error ends this pass but not the loop; Finally
                ' disposes the client and the next pass creates a new one.
                SubPostANMessage(GsProject, 1000, 30)
                SubWriteInLog(GSLogFilename, "Got an error: " & Ex.Message)

            Finally
                LoHttpClient.Dispose()
            End Try

            ' Wait 10 secondes before trying again

            Await Task.Delay(10000)

            ' End wait 

            LiCounterRetry -= 1
            ' The 10-second wait also runs after the third unsuccessful pass, before the form is
            ' disposed.
            If LiCounterRetry = 0 Then Exit Do 'we must stop after 3 retry
        Loop

ExitPRG:
        ' Disposing the form closes it and raises Disposed, which logs "Closing".
        Me.Dispose()

    End Sub
#End Region

End Class
