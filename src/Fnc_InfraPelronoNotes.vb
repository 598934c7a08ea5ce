' Client helpers for a notes service. They gather the local identity into module-level fields: a
' program ID from PRG, the user, the computer, an IPv4 address found through WMI, and a GUID read
' from an INI file. They then build form-encoded requests from those fields and post them to two
' configured servers in turn. SubInitVarNotesSet fills the fields once per process behind a flag,
' and each function that builds a request calls it first, so callers need no set-up. Posts go
' through HttpPostPelronoNotes and FnsPostWWW, which keep a reply only if it contains "update
' done". Query functions then cut the value out of an `<action><run name="value" /></action>`
' reply. Option Compare Text makes every `=` and `<>` string test below ignore case.
Option Compare Text
Imports System.Runtime.CompilerServices
Imports System.IO
Module Fnc_InfraPelronoNotes


    ''' <summary>
    ''' Shared identity values that every request builder reads. SubInitVarNotesSet fills them, and
    ''' SubReadParmsNotes may overwrite some of them later, so their content depends on which of the
    ''' two ran last.
    ''' </summary>
    Public GSNotesProject As String
    Public GSNotesComputerName As String
    Public GSNotesIDName As String
    Public GSNotesGuid As String
    Public GSNotesUserName As String
    ''' <summary>
    ''' Set only by SubReadParmsNotes, to "EN" or "FR". It stays Nothing if that routine is never
    ''' called.
    ''' </summary>
    Public GSNotesLang As String

    ''' <summary>
    ''' Guard for SubInitVarNotesSet. Nothing in this module sets it back to False, so
    ''' initialization happens at most once per process.
    ''' </summary>
    Private GBVarNotesSet As Boolean = False


    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" _
                                               (ByVal lpApplicationName As String _
                                               , ByVal lpKeyName As String _
                                               , ByVal lpString As String, ByVal lpFileName As String) As Int32


    ''' <summary>
    ''' Declared Unicode so strings marshal as UTF-16 to the W entry point. lpReturnedString is a
    ''' preallocated buffer that the function fills in place and sizes by nSize.
    ''' </summary>
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" _
                                               (ByVal lpApplicationName As String _
                                               , ByVal lpKeyName As String _
                                               , ByVal lpDefault As String _
                                               , ByVal lpReturnedString As String _
                                               , ByVal nSize As Int32 _
                                               , ByVal lpFileName As String) As Int32


    '-----------------------------------------------------------------------
    ' Initialize global variables
    '-----------------------------------------------------------------------
    Public Sub SubInitVarNotesSet()



        ' The whole body runs only on the first call. A later change to PRG, USERNAME or
        ' COMPUTERNAME is not picked up unless SubReadParmsNotes overwrites the fields.
        If GBVarNotesSet = False Then

            ' The flag is set before any work is done. GetPelronoNotesuuid calls back into this
            ' routine whenever the flag is False, so setting it first makes that call return
            ' instead of recursing.
            GBVarNotesSet = True

            ' set the project assystnotes name
            ' this is used to write in the log file
            Dim temp As String
            temp = Path.GetFileName(System.Windows.Forms.Application.ExecutablePath)
            Dim indexpoint As Integer = temp.IndexOf(".exe", StringComparison.OrdinalIgnoreCase)
            If indexpoint > 0 Then
                GSNotesProject = temp.Substring(0, indexpoint).ToUpper()
            Else
                GSNotesProject = temp.ToUpper()
            End If
            ' The stored project name is the executing assembly's name in upper case.
            GSNotesProject = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name.ToUpper()


            ' Initialize the Identificateur name
            GSNotesIDName = If(Environment.GetEnvironmentVariable("PRG"), "").ToUpper
            ' An unset or empty PRG variable gives the fixed ID "NOTSET", so the ID slot in every
            ' request is never empty.
            If GSNotesIDName = "" Then
                GSNotesIDName = "NOTSET"
            End If

            ' Initialize the User name
            GSNotesUserName = If(Environment.GetEnvironmentVariable("USERNAME"), "").ToUpper
            If GSNotesUserName = "" Then
                ' This fallback comes from the runtime and is not upper-cased, unlike the
                ' environment value above.
                GSNotesUserName = Environment.UserName
            End If
            ' The French name of the local system account is mapped to SYSTEM so the SYSTEM test
            ' in GetPelronoNotesuuid matches it. Option Compare Text makes this comparison ignore
            ' case.
            If GSNotesUserName = "SYSTÈME" Then GSNotesUserName = "SYSTEM"

            ' This must run after the user name is set, because GetPelronoNotesuuid reads
            ' GSNotesUserName to choose which INI file holds the GUID.
            GSNotesGuid = GetPelronoNotesuuid()

            ' Initialize Computer names
            GSNotesComputerName = If(Environment.GetEnvironmentVariable("COMPUTERNAME"), "").ToUpper
            ' Same pattern as the user name: the environment variable first, then the runtime's
            ' machine name.
            If GSNotesComputerName = "" Then
                GSNotesComputerName = Environment.MachineName
            End If


        End If

    End Sub

    Public Function GetLocalIpAddress() As String

        ' Returned unchanged when WMI cannot connect, the query throws, or no adapter has both a
        ' usable gateway and a matching address.
        Dim oMyIp As String = "127.0.0.1"

        Try
            ' Connects to the local WMI namespace. Both Try blocks swallow every error, so the
            ' function never throws to its caller.
            Dim oMs As System.Management.ManagementScope = New System.Management.ManagementScope("\\.\" & "root\cimv2")
            oMs.Connect()
            Try
                If oMs.IsConnected Then
                    Dim oQuery As Management.SelectQuery = Nothing
                    ' Only adapters with IP enabled are listed. Each one exposes DefaultIPGateway
                    ' and IPAddress as arrays.
                    oQuery = New Management.SelectQuery("Select * from Win32_NetworkAdapterConfiguration where IPEnabled = 'True'")
                    Dim oSearcher As System.Management.ManagementObjectSearcher = New System.Management.ManagementObjectSearcher(oMs, oQuery)
                    Dim oReturnCollection As System.Management.ManagementObjectCollection = oSearcher.Get()
                    Dim sTempIp As String = ""
                    For Each oReturn As System.Management.ManagementObject In oReturnCollection
                        ' Réseau internet activé
                        If oReturn.Item("DefaultIPGateway") IsNot Nothing Then
                            Dim ArrayGateway = oReturn.Item("DefaultIPGateway")
                            For Each sGateway As String In ArrayGateway
                                ' A zero gateway is skipped. Only the first non-zero gateway of an
                                ' adapter is used to build the prefix.
                                If sGateway <> "0.0.0.0" Then
                                    sTempIp = Mid(sGateway, 1, InStrRev(sGateway, ".", , Microsoft.VisualBasic.CompareMethod.Text))
                                    Exit For
                                End If
                            Next
                            ' recherche de l'@ip
                            If sTempIp <> "" Then
                                If oReturn.Item("IPAddress") IsNot Nothing Then
                                    Dim Arrayip = oReturn.Item("IPAddress")
                                    For Each sip As String In Arrayip
                                        If InStr(sip, sTempIp, Microsoft.VisualBasic.CompareMethod.Text) <> 0 Then
                                            oMyIp = sip
                                            ' Exit Try leaves both loops and the inner Try at
                                            ' once, so the first match wins and oMyIp keeps it.
                                            Exit Try
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception

            End Try
        Catch ex As Exception

        End Try
        Return oMyIp
    End Function
    '-----------------------------------------------------------------------
    ' renvoie la license à utiliser pour une application, vide si pas de license
    ' o consulter PelronoNotes
    ' la license est extraite à partir du produit installé pour PelronoNotes
    '-----------------------------------------------------------------------
    Public Function GetLicense(ByVal sProduct As String) As String


        ' The same guard opens each function that builds a request, so the shared fields are
        ' filled before they are put into the message.
        If Not GBVarNotesSet Then
            SubInitVarNotesSet()
        End If

        Dim sIDX = GetIdx()

        Dim PSURl As String = "updatedbsvc.asp"

        ' The form body sent to updatedbsvc.asp. GetIdx supplies the composite idx string, and the
        ' uuid is the GUID found at initialization or, if none was found, "-1".
        Dim PSMsg As String = "svc=getlicence&product=" & sProduct & "&prg=" & GSNotesIDName & "&idx=" & sIDX & "&uuid=" & GSNotesGuid & ""

        Dim s As String
        s = HttpPostPelronoNotes(PSURl, PSMsg)

        Dim index1 As Integer
        Dim index2 As Integer
        ' index1 points just past the opening marker. For product "ABC" and the reply
        ' `<action><run ABC="K1" /></action>`, the 18-character marker starts at 1, so index1 is
        ' 19. The closing `" /></action>` starts at 21, so index2 is 21 and Mid returns the 2
        ' characters "K1".
        index1 = InStr(s, "<action><run " & sProduct & "=""", CompareMethod.Text) + Len("<action><run " & sProduct & "=""")
        index2 = InStr(s, """ /></action>", CompareMethod.Text)

        ' A reply with no closing marker yields an empty license. So does an empty reply from
        ' HttpPostPelronoNotes.
        If index2 > 0 Then
            GetLicense = Mid(s, index1, index2 - index1)
        Else
            GetLicense = ""
        End If


    End Function

    '-----------------------------------------------------------------------
    ' renvoie la license à utiliser pour une application, vide si pas de license
    ' o consulter PelronoNotes
    ' la license est extraite à partir du serial key PelronoNotes  
    '-----------------------------------------------------------------------
    Public Function GetLicenseKey(ByVal sProduct As String) As String

        Dim s As String
        Dim sIDX As String
        Dim index1 As Integer
        Dim index2 As Integer
        Dim PSURl As String
        Dim PSMsg As String


        If Not GBVarNotesSet Then
            SubInitVarNotesSet()
        End If

        sIDX = GetIdx()
        PSURl = "updatedbsvc.asp"

        ' Same request and parsing as GetLicense, with service name getlicencekey in place of
        ' getlicence.
        PSMsg = "svc=getlicencekey&product=" & sProduct & "&prg=" & GSNotesIDName & "&idx=" & sIDX & "&uuid=" & GSNotesGuid & ""

        s = HttpPostPelronoNotes(PSURl, PSMsg)

        index1 = InStr(s, "<action><run " & sProduct & "=""", CompareMethod.Text) + Len("<action><run " & sProduct & "=""")
        index2 = InStr(s, """ /></action>", CompareMethod.Text)

        If index2 > 0 Then
            GetLicenseKey = Mid(s, index1, index2 - index1)
        Else
            GetLicenseKey = ""
        End If


    End Function

    '-----------------------------------------------------------------------
    ' renvoie le serial key uuid associé à un idname
    '-----------------------------------------------------------------------
    Public Function GetLinkToIdx(ByVal sIdName As String) As String

        If Not GBVarNotesSet Then
            SubInitVarNotesSet()
        End If

        'idName
        Dim psIdName As String
        ' The user name is used by default; a non-empty argument replaces it in the third slot.
        psIdName = GSNotesUserName

        Dim sReplacePrg As String = ""
        If sIdName <> "" Then
            psIdName = sIdName
        End If


        ' Four-slot index with the first slot left empty, then computer name, then ID name. For
        ' computer PC1 and user BOB it is "_!0__!1_PC1_!2_BOB_!3_", unlike the five-slot string
        ' from GetIdx.
        Dim sMdx As String = "_!0_" + sReplacePrg + "_!1_" + GSNotesComputerName + "_!2_" + psIdName + "_!3_"
        Dim sIdx, s, PSURl, PSMsg As String
        PSURl = "updatedbsvc.asp"
        PSMsg = "svc=getlinktoidx&prg=" & GSNotesIDName & "&idx=" & sMdx & "&uuid=" & GSNotesGuid & ""
        s = HttpPostPelronoNotes(PSURl, PSMsg)

        Dim index1 As Integer
        Dim index2 As Integer
        index1 = InStr(s, "<action><run linktoidx=""", CompareMethod.Text) + Len("<action><run linktoidx=""")
        index2 = InStr(s, """ /></action>", CompareMethod.Text)

        ' Parsed like the other queries, with linktoidx as the attribute name. A reply without the
        ' closing marker gives "".
        If index2 = 0 Then
            sIdx = ""
        Else
            sIdx = Mid(s, index1, index2 - index1)
        End If
        GetLinkToIdx = sIdx

    End Function
    '-----------------------------------------------------------------------
    ' renvoie le numéro du magasin 
    ' sur base du poste courant ou sur base d'un ID name
    '-----------------------------------------------------------------------
    Public Function GetStoreNum(ByVal sIdName As String) As String

        If Not GBVarNotesSet Then
            SubInitVarNotesSet()
        End If

        Dim sReplaceIP As String = GetLocalIpAddress()
        Dim sReplacePrg As String = ""

        'idName
        Dim psIdName As String
        Dim sMdx, s, PSURl, PSMsg As String
        psIdName = GSNotesUserName

        If sIdName <> "" Then
            psIdName = sIdName
        End If


        ' Same layout as in GetLinkToIdx, but the first slot holds the local address from
        ' GetLocalIpAddress.
        sMdx = "_!0_" & sReplaceIP & "_!1_" & GSNotesComputerName & "_!2_" & psIdName & "_!3_"

        PSURl = "updatedbsvc.asp"
        PSMsg = "svc=getstorenum&prg=" & GSNotesIDName & "&idx=" & sMdx & "&uuid=" & GSNotesGuid & ""
        s = HttpPostPelronoNotes(PSURl, PSMsg)

        Dim index1 As Integer
        Dim index2 As Integer
        index1 = InStr(s, "<action><run storenum=""", CompareMethod.Text) + Len("<action><run storenum=""")
        index2 = InStr(s, """ /></action>", CompareMethod.Text)

        ' The store number is the storenum attribute of the reply, or "" when the closing marker
        ' is absent.
        If index2 = 0 Then GetStoreNum = "" Else GetStoreNum = Mid(s, index1, index2 - index1)

    End Function


    '-----------------------------------------------------------------------
    ' Put an Item in the db inventory
    'The item is attached to the server inventory named sLsLicenseProject
    ' or to the client if sItemClient is true
    ' Create a default inventory sIdName$ when sItemClient is true 
    '-----------------------------------------------------------------------
    Public Function SendInvItem(ByVal sItem As String, ByVal sItemValue As String, Optional ByVal LsLicenseProject As String = "", Optional ByVal sItemClient As Boolean = False)

        If Not GBVarNotesSet Then
            SubInitVarNotesSet()
        End If

        Dim sReplaceIP As String
        Dim sIdx As String
        Dim sPostData As String

        sReplaceIP = GetLocalIpAddress()

        If sItemClient Then
            sIdx = "_!0_255.255.255.255_!1_" & GSNotesIDName & "_!2_" & GSNotesIDName & "_!3_" & GSNotesIDName & "_!4_"
            ' Item name and value are escaped with Uri.EscapeDataString, so characters such as &
            ' or = cannot split the form fields.
            sPostData = "idx=" & sIdx & "&idn=" & Uri.EscapeDataString(sItem) & "&idv=" & Uri.EscapeDataString(sItemValue) & "&lp=" & LsLicenseProject

        Else
            sIdx = GetIdx()
            sPostData = "idx=" & sIdx & "&idn=" & Uri.EscapeDataString(sItem) & "&idv=" & Uri.EscapeDataString(sItemValue) & "&uuid=" & GSNotesGuid & "&lp=" & LsLicenseProject
        End If
        ' Returns the raw reply from the first server that answered "update done", or "" if
        ' neither did.
        SendInvItem = HttpPostPelronoNotes("updatedbinv.asp", sPostData)

    End Function

    '-----------------------------------------------------------------------
    ' récupère la valeur d'un item donné pour un client ou un item 
    ' du serveur spécifié dans db
    '-----------------------------------------------------------------------
    Public Function GetInvItem(ByVal sItem As String, Optional ByVal DB As String = "", Optional ByVal sItemClient As Boolean = False) As String

        If Not GBVarNotesSet Then
            SubInitVarNotesSet()
        End If

        Dim sReplaceIP, sPostData, sIdx, sData As String

        sReplaceIP = GetLocalIpAddress()

        ' Chooses the index the same way as SendInvItem. The optional DB value is passed as the db
        ' field so the server can pick the inventory to read.
        If sItemClient Then
            sIdx = "_!0_255.255.255.255_!1_" + GSNotesIDName + "_!2_" + GSNotesIDName + "_!3_" & GSNotesIDName & "_!4_"
            sPostData = "idx=" & sIdx & "&idn=" & Uri.EscapeDataString(sItem) & "&db=" & DB
        Else
            sIdx = GetIdx()
            sPostData = "idx=" & sIdx & "&idn=" & Uri.EscapeDataString(sItem) & "&uuid=" & GSNotesGuid & "&db=" & DB
        End If

        sData = HttpPostPelronoNotes("getdbinv.asp", sPostData)

        Dim index1 As Integer
        Dim index2 As Integer
        index1 = InStr(sData, "<action><run GetInvItem=""", CompareMethod.Text) + Len("<action><run GetInvItem=""")
        index2 = InStr(sData, """ /></action>", CompareMethod.Text)
        ' Extracts the GetInvItem attribute the same way as GetLicense, so an item not found on
        ' either server comes back as "".
        If index2 = 0 Then GetInvItem = "" Else GetInvItem = Mid(sData, index1, index2 - index1)


    End Function

    '-----------------------------------------------------------------------
    ' Get the Idx associated to the computer PelronoNotes
    '-----------------------------------------------------------------------
    Function GetIdx() As String

        ' Renvoie la valeur de l'idx

        If Not GBVarNotesSet Then
            SubInitVarNotesSet()
        End If

        Dim sReplaceIP As String

        sReplaceIP = GetLocalIpAddress()
        GetIdx = "_!0_" & sReplaceIP & "_!1_" & GSNotesComputerName & "_!2_" & GSNotesUserName & "_!3_" & GSNotesIDName & "_!4_"

    End Function


    ' Write a State message in PelronoNotes state
    '-----------------------------------------------------------------------
    Public Function PostState(ByVal sProjectType As String, ByVal sProjectName As String, ByVal iStep As Integer, ByVal iState As Integer, Optional ByVal sReplacePrg As String = "", Optional ByVal bNoguid As Boolean = False) As String


        If Not GBVarNotesSet Then
            SubInitVarNotesSet()
        End If

        Dim sIdxPrg As String
        Dim sreplaceIP As String
        Dim sGuid As String

        sreplaceIP = GetLocalIpAddress()


        sIdxPrg = GSNotesIDName
        ' A non-empty replacement program name is upper-cased and sent as idx in place of the
        ' module's program ID. Here idx carries only that name, not the composite string from
        ' GetIdx.
        If sReplacePrg <> "" Then sIdxPrg = sReplacePrg.ToUpper

        sGuid = ""
        ' With bNoguid set to True the uuid field is sent empty instead of the stored GUID.
        If bNoguid = False Then sGuid = GSNotesGuid

        Dim PSURl, PSMsg As String
        PSURl = "updatedbsvc.asp"
        ' The caller's project type becomes the svc value. iStep and iState are sent as acode and
        ' scode.
        PSMsg = "svc=" & sProjectType & "&idx=" & sIdxPrg & "&adrs=" & sreplaceIP & "&prj=" & sProjectName & "&acode=" & iStep & "&scode=" & iState & "&uuid=" & sGuid & ""


        PostState = HttpPostPelronoNotes(PSURl, PSMsg)

    End Function

    Public Function GenerateUID() As String
        ' A fresh random GUID in its default hyphenated form, independent of the stored
        ' GSNotesGuid.
        GenerateUID = Guid.NewGuid().ToString()
    End Function

    '-----------------------------------------------------------------------
    ' Get the uuid associated to the computer PelronoNotes
    '-----------------------------------------------------------------------
    Public Function GetPelronoNotesuuid() As String


        ' When called from SubInitVarNotesSet the flag is already True, so this guard does not
        ' re-enter initialization.
        If Not GBVarNotesSet Then
            SubInitVarNotesSet()
        End If

        Dim sNotesUser As String
        Dim sPathData As String
        Dim sReturn As String
        Dim sPathtst As String
        Dim sOtheruser As String


        ' Notes user
        '-----------------------------------
        Try
            ' Folder lookup failures leave an empty base path. The APPDATA variable below then
            ' takes priority whenever it is non-empty.
            sPathData = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)
        Catch ex As Exception
            sPathData = ""
        End Try

        ' Notes user
        '-----------------------------------
        sPathtst = Environment.GetEnvironmentVariable("APPDATA")


        If sPathtst <> "" Then
            sPathData = sPathtst
        End If

        ' test si PelronoNotes est installé pour l'utilisateur connecté 
        sPathData = sPathData + "\Syrafen Health Solutions\PelronoNotes\PelronoNotes.ini"


        ' déterminer le compte notes
        sNotesUser = GSNotesUserName

        ' A computer account name such as PC1$ is treated as SYSTEM, so a service running as the
        ' machine account reads the same file as the local system account.
        If sNotesUser = Environment.MachineName + "$" Then
            sNotesUser = "SYSTEM"
        End If

        If sNotesUser <> "" Then
            sOtheruser = sNotesUser
        Else
            ' Only an empty user name falls back to the runtime user name.
            sOtheruser = System.Environment.UserName
        End If

        ' CONTOURNEMENT 
        ' si le compte est system chercher dans le user system un notes déjà installé et prendre son uuid
        If sOtheruser = "SYSTEM" Then
            ' For SYSTEM the per-user file is not used. The GUID is read from the install folder
            ' under Program Files (x86), or under Program Files where that variable is empty.
            sPathData = System.Environment.GetEnvironmentVariable("ProgramFiles(x86)")
            If sPathData = "" Then sPathData = System.Environment.GetEnvironmentVariable("ProgramFiles")
            sPathData &= "\Syrafen Health Solutions\PelronoNotes\PelronoNotes\PelronoNotes.ini"
        End If

        ' Reads the GUID key of the CONFIG section. A missing file, section or key all give "".
        sReturn = FnsReadIniNotes(sPathData, "CONFIG", "GUID")

        ' no uuid
        If sReturn = "" Then sReturn = "-1"

        GetPelronoNotesuuid = sReturn


    End Function

    '-----------------------------------------------------------------------
    ' Add a role to the local client 
    '-----------------------------------------------------------------------
    Public Function SetPelronoNotesRole(ByVal sRoleId As String, ByVal sRoleIdValue As String) As String


        If Not GBVarNotesSet Then
            SubInitVarNotesSet()
        End If

        Dim sReplaceIP As String
        Dim sIdx As String
        Dim sPostData As String

        sReplaceIP = GetLocalIpAddress()

        sIdx = GetIdx()
        ' Role ID and value are placed in the body as given, next to the composite idx and the
        ' GUID.
        sPostData = "idx=" & sIdx & "&role=" & sRoleId & "&rolev=" & sRoleIdValue & "&uuid=" & GSNotesGuid & ""

        SetPelronoNotesRole = HttpPostPelronoNotes("updaterole.asp", sPostData)

    End Function

    '---------------------------------------------------------------------
    'Send an http post call to assystnotes with 2 servers
    '---------------------------------------------------------------------
    Public Function HttpPostPelronoNotes(ByVal sUrl As String, ByVal sParm As String) As String


        Dim icount As Integer = 2
        ' The bound 2 gives three slots (0 to 2). The loop uses only the first two, one per
        ' configured server.
        Dim PsURl(icount) As String
        Dim i As Integer
        Dim PSMsg As String

        HttpPostPelronoNotes = ""

        ' The AppSettings values are joined directly to the page name, so each must already end
        ' with the path separator.
        PsURl(0) = ConfigurationManager.AppSettings("PelronoNotesServer1") & sUrl
        PsURl(1) = ConfigurationManager.AppSettings("PelronoNotesServer2") & sUrl

        For i = 0 To icount - 1
            ' Each attempt waits one second here and another second inside FnsPostWWW before the
            ' request is sent.
            Threading.Thread.Sleep(1000)
            PSMsg = FnsPostWWW(PsURl(i), sParm)
            ' The first reply containing "update done" ends the loop. Server 2 is tried only when
            ' server 1 fails that test.
            If InStr(PSMsg, "update done", CompareMethod.Text) <> 0 Then
                Exit For
            End If
            ' Cleared so a failed attempt, including an "ERROR:" text from FnsPostWWW, is returned
            ' as "" when both servers fail.
            PSMsg = ""
        Next
        HttpPostPelronoNotes = PSMsg
    End Function
    '---------------------------------------------------------------------
    ' Add a message to pelronoNotes. Message is generic project and transaction 
    ' update to every PelronoNotes installed program
    '---------------------------------------------------------------------
    Public Sub SubPostANMessage(ByRef PSProject As String, ByRef PIState As Short, ByRef PIStatus As Short)

        Dim PSURl As String
        Dim PSMsg As String
        Dim sContent As String
        Dim PSReplaceIP As String


        If Not GBVarNotesSet Then
            SubInitVarNotesSet()
        End If


        ' Nothing is sent unless the project name is non-empty, the state is between 1 and 9999
        ' and the status is positive. For example, state 0 or 10000 is silently ignored.
        If PSProject <> "" And PIState > 0 And PIState < 10000 And PIStatus > 0 Then

            PSReplaceIP = GetLocalIpAddress()

            ' Same field layout as PostState with svc fixed to apps. The ByRef arguments are only
            ' read, never written.
            PSMsg = "svc=apps&idx=" & GSNotesIDName & "&adrs=" & PSReplaceIP & "&prj=" & PSProject & "&acode=" & PIState & "&scode=" & PIStatus & "&uuid=" & GSNotesGuid
            PSURl = ConfigurationManager.AppSettings("PelronoNotesServer1") & "updatedbsvc.asp"


            sContent = FnsPostWWW(PSURl, PSMsg)
            ' Falls back to server 2 only when server 1's reply lacks "update done". The second
            ' reply is not checked, and nothing is reported to the caller.
            If InStr(sContent, "update done", CompareMethod.Text) = 0 Then
                PSURl = ConfigurationManager.AppSettings("PelronoNotesServer2") & "updatedbsvc.asp"
                sContent = FnsPostWWW(PSURl, PSMsg)
            End If

        End If


    End Sub
    '---------------------------------------------------------------------
    ' Post and wait that the post message is processed
    '---------------------------------------------------------------------
    Private Function FnsPostWWW(ByRef PsURL As String, ByRef PSMsg As String) As String

        Dim sReturn As String = ""
        Dim baPostBytes As Byte()
        ' The body is UTF-8, and ContentLength uses the byte count, which can exceed the character
        ' count for accented text.
        baPostBytes = System.Text.Encoding.UTF8.GetBytes(PSMsg)

        Dim requete As System.Net.WebRequest = Net.WebRequest.Create(PsURL)
        Threading.Thread.Sleep(1000)

        Try
            ' Sends the current Windows credentials so servers that require integrated
            ' authentication accept the post.
            requete.Credentials = System.Net.CredentialCache.DefaultCredentials
            requete.Method = "POST"
            ' ContentLength must be set before GetRequestStream, because the header is fixed once
            ' the body stream is opened.
            requete.ContentLength = baPostBytes.Length
            requete.ContentType = "application/x-www-form-urlencoded"


            Dim dataStream As System.IO.Stream = requete.GetRequestStream()
            dataStream.Write(baPostBytes, 0, baPostBytes.Length)
            dataStream.Close()

            Dim resp As System.Net.WebResponse


            resp = requete.GetResponse()
            Dim streamRep As New System.IO.StreamReader(resp.GetResponseStream())
            Dim sResponse As String
            sResponse = streamRep.ReadToEnd()
            streamRep.Close()
            resp.Close()
            ' verification retour update done
            If sResponse.IndexOf("update done", StringComparison.InvariantCultureIgnoreCase) <> -1 Then
                sReturn = sResponse
            End If

        Catch ex As Exception
            'On n'a pas obtenu de reponse ( erreur 500 par ex. )
            If TypeOf ex Is System.Net.WebException Then
                ' Network-level failures, including HTTP error statuses raised as WebException,
                ' get the connection message. Any other exception gets the internal-error text
                ' with the URL.
                sReturn = "ERROR:" & "....Erreur de connexion au serveur, vérifier la connexion réseau du poste"
            Else
                sReturn = "ERROR:" & "....Internal error 500 with URL " & PsURL
            End If
        End Try
        Return sReturn

    End Function

    '---------------------------------------------------------------------
    ' Read PelronoNotes parms
    '---------------------------------------------------------------------
    Public Sub SubReadParmsNotes()


        ' read assystnotes state configuration file and populate state vars
        ' read the file in ssystnotes user appdata folder
        Dim PSIniPath As String
        Dim rk As Microsoft.Win32.RegistryKey

        ' Safe to call repeatedly because the flag stops re-initialization. The fields below are
        ' then overwritten regardless of what initialization set.
        SubInitVarNotesSet()

        ' Notes user
        '-----------------------------------
        PSIniPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData)

        ' The APPDATA value under HKCU\Volatile Environment replaces the known-folder path when
        ' present. The key is opened read-only and closed afterwards.
        rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Volatile Environment", False)

        If Not (rk Is Nothing) AndAlso Not (rk.GetValue("APPDATA") Is Nothing) Then
            PSIniPath = rk.GetValue("APPDATA")
        End If
        If Not (rk Is Nothing) Then rk.Close()


        ' Replaces the COMPUTERNAME-based value from initialization with the runtime machine name.
        GSNotesComputerName = Environment.MachineName

        GSNotesLang = System.Globalization.CultureInfo.CurrentUICulture.ToString
        If GSNotesLang <> "" Then

            ' The culture name is searched case-sensitively: "en-US" gives EN, while "fr-BE" or
            ' any name without "en" gives FR. An empty name (invariant culture) gives EN.
            If GSNotesLang.Contains("en") Then
                GSNotesLang = "EN"
            Else
                GSNotesLang = "FR"
            End If
        Else
            GSNotesLang = "EN"
        End If

        ' Initialize the User name
        GSNotesUserName = If(Environment.GetEnvironmentVariable("USERNAME"), "").ToUpper

        ' test si PelronoNotes est installé pour l'utilisateur connecté 
        PSIniPath = PSIniPath + "\Syrafen Health Solutions\PelronoNotes" + "\assystnotes.ini"

        ' The program ID comes first from this file's IDName key, then from PRG, then from the
        ' user name, each used only if the one before it is empty.
        GSNotesIDName = FnsReadIniNotes(PSIniPath, "CONFIG", "IDName")


        If GSNotesIDName = "" Then

            GSNotesIDName = Environ("PRG")

            If GSNotesIDName = "" Then GSNotesIDName = GSNotesUserName

        End If

        ' Replaces the GUID read from PelronoNotes.ini at initialization with the one from
        ' assystnotes.ini, which may be empty.
        GSNotesGuid = FnsReadIniNotes(PSIniPath, "CONFIG", "GUID")

    End Sub

    '---------------------------------------------------------------------
    ' read in ini file
    '---------------------------------------------------------------------
    Public Function FnsReadIniNotes(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String) As String

        Dim sDefault As String
        Dim sTmp As String
        Dim nRet As Integer

        sDefault = ""
        ' A 1024-character buffer. GetPrivateProfileString returns the count of characters copied,
        ' not counting the terminator, and longer values are cut to fit.
        sTmp = Space(1024)
        nRet = GetPrivateProfileString(SectionName, KeyName, sDefault, sTmp, sTmp.Length, INIPath)
        ' A zero count covers a missing file, section or key, because the default passed in is
        ' empty.
        If nRet > 0 Then
            Return sTmp.Substring(0, nRet)
        Else
            Return ""
        End If

    End Function

End Module
