' Stand-in for the PelronoNotes inventory service (the two servers that Fnc_InfraPelronoNotes.vb
' posts to), which can't be reached here. It listens on the loopback address given to it, prints
' one line per request (page and fields) and keeps what it is sent in memory.
' Start: mono PelronoNotesServer.exe http://127.0.0.1:PORT/ [COMPUTER=STORENUM ...]
Imports System.Net

Module Program

    ' (lp or db, idx, idn) -> inventory value; (idx, role) -> role value; (computer, name) -> uuid
    ReadOnly GoInventory As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ReadOnly GoRoles As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ReadOnly GoUuids As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ReadOnly GoStoreNums As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Sub Main(Args As String())
        For Each sEntry In Args.Skip(1)
            Dim sParts = sEntry.Split("="c)
            GoStoreNums(sParts(0)) = sParts(1)
        Next

        Dim oListener As New HttpListener()
        oListener.Prefixes.Add(Args(0))
        oListener.Start()
        Console.WriteLine("PelronoNotes stand-in listening on " & Args(0))

        Do
            Dim oContext = oListener.GetContext()
            Dim sPage = oContext.Request.Url.AbsolutePath.TrimStart("/"c)
            Dim sBody = New IO.StreamReader(oContext.Request.InputStream).ReadToEnd()
            Console.WriteLine(sPage & " " & sBody)

            Dim oFields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each sPair In sBody.Split("&"c)
                Dim i = sPair.IndexOf("="c)
                If i > 0 Then oFields(WebUtility.UrlDecode(sPair.Substring(0, i))) = WebUtility.UrlDecode(sPair.Substring(i + 1))
            Next

            Dim sReply = FnsAnswer(sPage.ToLowerInvariant(), oFields)
            Dim baReply = Text.Encoding.UTF8.GetBytes(sReply)
            oContext.Response.ContentLength64 = baReply.Length
            oContext.Response.OutputStream.Write(baReply, 0, baReply.Length)
            oContext.Response.Close()
        Loop
    End Sub

    Private Function FnsField(oFields As Dictionary(Of String, String), sName As String) As String
        Dim sValue As String = ""
        oFields.TryGetValue(sName, sValue)
        Return If(sValue, "")
    End Function

    ' The value between _!N_ and the next _! in an idx, or "".
    Private Function FnsIdxPart(sIdx As String, iPart As Integer) As String
        Dim i = sIdx.IndexOf("_!" & iPart & "_")
        If i < 0 Then Return ""
        i += 4
        Dim j = sIdx.IndexOf("_!", i)
        Return If(j < 0, sIdx.Substring(i), sIdx.Substring(i, j - i))
    End Function

    ' A found value, in the form that the client looks for.
    Private Function FnsRun(sName As String, sValue As String) As String
        Return "<action><run " & sName & "=""" & sValue & """ /></action> update done"
    End Function

    Private Function FnsAnswer(sPage As String, oFields As Dictionary(Of String, String)) As String
        Dim sSvc = FnsField(oFields, "svc").ToLowerInvariant()
        Dim sIdx = FnsField(oFields, "idx")
        Dim sHost = FnsIdxPart(sIdx, 1) & "|" & FnsIdxPart(sIdx, 2)

        ' Every request but the look-up itself tells which uuid a computer and name last sent.
        If sSvc <> "getlinktoidx" AndAlso sHost <> "|" AndAlso FnsField(oFields, "uuid") <> "" Then
            GoUuids(sHost) = FnsField(oFields, "uuid")
        End If

        Dim sValue As String = Nothing
        Select Case sPage
            Case "updatedbsvc.asp"
                Select Case sSvc
                    Case "getlicence", "getlicencekey"
                        Return "licence refused"
                    Case "getlinktoidx"
                        If GoUuids.TryGetValue(sHost, sValue) Then Return FnsRun("linktoidx", sValue)
                        Return "unknown"
                    Case "getstorenum"
                        If GoStoreNums.TryGetValue(FnsIdxPart(sIdx, 1), sValue) Then Return FnsRun("storenum", sValue)
                        Return "unknown"
                    Case Else
                        Return "update done"
                End Select
            Case "updatedbinv.asp"
                GoInventory(FnsField(oFields, "lp") & "|" & sIdx & "|" & FnsField(oFields, "idn")) = FnsField(oFields, "idv")
                Return "update done"
            Case "getdbinv.asp"
                If GoInventory.TryGetValue(FnsField(oFields, "db") & "|" & sIdx & "|" & FnsField(oFields, "idn"), sValue) Then Return FnsRun("GetInvItem", sValue)
                Return "unknown"
            Case "updaterole.asp"
                GoRoles(sIdx & "|" & FnsField(oFields, "role")) = FnsField(oFields, "rolev")
                Return "update done"
        End Select
        Return "unknown page"
    End Function

End Module
