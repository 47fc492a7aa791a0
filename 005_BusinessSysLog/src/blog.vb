Imports System.Data.OleDb
Imports System.ServiceProcess
Imports System.IO
Imports System.Xml
Imports System.Text

Public Class blog
    ''' <summary>
    ''' Shared, so every instance writes LogItem values through the same Crypto object; VaieCripta
    ''' passes each field through its EncryptData before the value reaches the XML file.
    ''' </summary>
    Public Shared CryXml As New Crypto("<xml-encryption-key>")
    ''' <summary>
    ''' Instance-level Crypto whose DecryptData is applied to the connection, account and port
    ''' settings read by the Configurazione properties below.
    ''' </summary>
    Private Cry As New Crypto("<config-encryption-key>")
    ''' <summary>
    ''' Composite format for the OLE DB connection string. StringaConnessione fills {0} with
    ''' Catalogo, {1} with DataSource, {2} with UsernameDB and {3} with PasswordDB, so its argument
    ''' order must follow these indexes. Connect Timeout is given in seconds.
    ''' </summary>
    Private sconnPrefEN As String = "Provider=SQLOLEDB.1;Password={3};Persist Security Info=True;User ID={2};Initial Catalog={0};Data Source={1};Connect Timeout=600;"
    ''' <summary>
    ''' Resolved next to the executable, so the configuration moves with the install folder;
    ''' blog_Load logs a message and never listens when this file is absent.
    ''' </summary>
    Private FileConfigurazione As String = My.Application.Info.DirectoryPath & "\config.xml"
    Private CR As New ConfigManager(FileConfigurazione, True)
    ''' <summary>
    ''' Set once in blog_Load from the ISDEBUG column. While it is True, ListenForSyslogs copies
    ''' every raw packet to RegSysList.log through ScriviDebug.
    ''' </summary>
    Private IsDebug As Boolean = False
    ''' <summary>
    ''' Shared admin list, filled once by ListenForSyslogs before its receive loop starts.
    ''' CercaAdminDS filters dtAmministratori, the first table of this set, for each packet that
    ''' yields a user, so the list is not refreshed while listening.
    ''' </summary>
    Private Shared dsAmministratori As DataSet
    Private Shared dtAmministratori As DataTable
    ''' <summary>
    ''' Translation file resolved next to the executable; Traduci reads every message key from it in
    ''' blog_Load and ListenForSyslogs.
    ''' </summary>
    Public Shared FileTraduzione As String = My.Application.Info.DirectoryPath & "\translate.xml"
    Private Shared TR As New TranslateManager(FileTraduzione, False)
    ''' <summary>
    ''' Written only by the two AS400 branches of FillLog, each of which assigns it before comparing
    ''' it. Being a field, it keeps the last packet's value between calls.
    ''' </summary>
    Private TipoJ As String = String.Empty
    Private StatoJ As String = String.Empty
    ''' <summary>
    ''' Shared by ScriviTxt and ScriviDebug, so appends to the two text logs from this instance do
    ''' not interleave.
    ''' </summary>
    Private lock As New Object

    ''' <summary>
    ''' Startup sequence: it checks the configuration, confirms the account may receive syslog and
    ''' has not expired, then hands control to ListenForSyslogs. That call blocks this Load handler
    ''' until the listener ends. Every path, including Exit Sub and any exception, passes through
    ''' the Finally block, so the application exits whenever this handler returns.
    ''' </summary>
    Private Sub blog_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Try
            ScriviTxt(Traduci("attivazione", LinguaAttiva))
            ' Both conditions use And, not AndAlso, so WizFinito is read even when the file is
            ' missing. Listening starts only when the file exists and WizFinito converts to True.
            If File.Exists(FileConfigurazione) And WizFinito Then

                '==============================================================================================
                ' Inizializzo (legge database da config e scope)
                '==============================================================================================

                ScriviTxt(Traduci("parametri", LinguaAttiva))


                ' Taken in UTC because the expiry read below is also converted to UTC before the
                ' two are compared.
                Dim dataoggi As Date = Date.UtcNow
                ' Always False when ServerSysLog is off, because VediSyslog queries the database
                ' only in that mode. The message below is logged only when the mode is on but the
                ' SYSLOG column is false or missing.
                Dim Syslog As Boolean = VediSyslog(UtenteBlog)
                If Syslog = False Then
                    If ServerSysLog Then
                        ScriviTxt(Traduci("main.scrivitxt.licnonv", LinguaAttiva))
                    End If
                    ' Leaving here still runs Finally, so the application exits without listening.
                    Exit Sub
                End If

                'Verifica Scadenza
                Dim scad As Date = VediScadenza(UtenteBlog)
                ' ToUniversalTime treats an Unspecified Kind as local time, so the stored expiry
                ' is read as local and compared in UTC against dataoggi.
                scad = scad.ToUniversalTime
                ' Read before listening starts, so a change to ISDEBUG takes effect only at the
                ' next start.
                IsDebug = VediDebug(UtenteBlog)

                ScriviTxt(Traduci("trovata.scadenza", LinguaAttiva) & scad)

                ' The comparison is strict, so an expiry equal to the current instant counts as
                ' expired. Example: expiry 10:00 UTC and now 09:59 UTC starts listening; at 10:00
                ' the Else branch runs.
                If dataoggi < scad Then
                    ScriviTxt(Traduci("utente.cloud", LinguaAttiva) & UtenteBlog)
                    ' UtenteBlog is decrypted from config on every read. An empty value skips
                    ' listening and falls through to Application.Exit.
                    If UtenteBlog <> "" Then
                        ScriviTxt(Traduci("syslog.porta", LinguaAttiva) & PortaSys)
                        ' Blocks until the receive loop ends, either because the service stopped
                        ' or because an exception escaped; execution then continues at
                        ' Application.Exit.
                        ListenForSyslogs(PortaSys)
                    End If
                Else
                    ' The string literal is converted to a Date for the comparison. It matches the
                    ' default that VediScadenza returns when there is no UTENTI row or SCADENZA is
                    ' null, and so separates that case from a real past expiry.
                    If scad = "01/01/1900" Then
                        ScriviTxt(Traduci("syslog.noscadenza", LinguaAttiva))
                    Else
                        ScriviTxt("licenza.scaduta" & scad)
                    End If
                    ' Closing the form is followed by Application.Exit in Finally regardless.
                    Me.Close()
                End If
            Else
                ScriviTxt(Traduci("noconfig", LinguaAttiva))
            End If
            ' Reached after the listener returns or when the configuration is missing; Finally
            ' calls Application.Exit once more.
            Application.Exit()
        Catch ex As Exception
            ScriviTxt(ex.Message)
            Application.Exit()
        Finally
            Application.Exit()
        End Try
    End Sub

#Region "Lingua"

    ''' <summary>
    ''' Keys are lower-cased before lookup, so callers may pass any case. A missing entry becomes an
    ''' empty string, and the log line then shows only the text appended to it.
    ''' </summary>
    Public Function Traduci(chiave As String, lang As String) As String
        Return IfNull(TR.LeggiValore(chiave.ToLower, lang), "")
    End Function

    ''' <summary>
    ''' Falls back to "it" both when the Lingua setting is empty and when reading it throws, so
    ''' translation lookups always receive a language code.
    ''' </summary>
    Public ReadOnly Property LinguaAttiva As String
        Get
            Try
                Return IfNull(CR.LeggiValoreConfig("Lingua"), "it")
            Catch ex As Exception
                Return "it"
            End Try
        End Get
    End Property

#End Region

#Region "Syslog"

    'Verifica scadenza account Cloud
    Private Function VediScadenza(usr As String) As Date
        ' Each DBDA access builds a new data-access object, and only the first matching row is
        ' read. With no row, or a null SCADENZA, the 01/01/1900 default comes back, which
        ' blog_Load treats as "no expiry found". IfNull returns a String, so the column value is
        ' turned into text and back into a Date by implicit conversion under the current culture.
        Dim scadenza As Date = "01/01/1900"
        Dim st As String = "select SCADENZA from UTENTI where UTENTE = ?"
        Using dataReader As IDataReader = DBDA.EseguiReader(st, {DBDA.OttieniParametro("UTENTE", usr)})
            If dataReader.Read Then
                scadenza = IfNull(dataReader("SCADENZA"), "01/01/1900")
            End If
            dataReader.Close()
        End Using
        Return scadenza
    End Function

    ''' <summary>
    ''' Same lookup pattern as VediScadenza, on the ISDEBUG column. A missing row or null value
    ''' gives False. The text from IfNull ("True", "False" or the "false" default) converts
    ''' implicitly to Boolean.
    ''' </summary>
    Private Function VediDebug(usr As String) As Boolean
        ' This local shadows the IsDebug field; blog_Load assigns the returned value to the field.
        Dim IsDebug As Boolean = False
        Dim st As String = "select ISDEBUG from UTENTI where UTENTE = ?"
        Using dataReader As IDataReader = DBDA.EseguiReader(st, {DBDA.OttieniParametro("UTENTE", usr)})
            If dataReader.Read Then
                IsDebug = IfNull(dataReader("ISDEBUG"), "false")
            End If
            dataReader.Close()
        End Using
        Return IsDebug
    End Function

    'Verifica abilitazione syslog
    Private Function VediSyslog(usr As String) As Boolean
        ' Queries only when ServerSysLog is True; otherwise the result is False without touching
        ' the database, and blog_Load then stops. A missing row or a null SYSLOG also yields
        ' False.
        Dim AttivaSysLog As Boolean = False
        Dim isCloud As Boolean = ServerSysLog
        Dim st As String = "select SYSLOG from UTENTI where UTENTE = ?"
        If isCloud Then
            Using dataReader As IDataReader = DBDA.EseguiReader(st, {DBDA.OttieniParametro("UTENTE", usr)})
                If dataReader.Read Then
                    AttivaSysLog = IfNull(dataReader("SYSLOG"), "false")
                End If
                dataReader.Close()
            End Using
        End If
        Return AttivaSysLog
    End Function

    'Raccolta pacchetti syslog
    Private Sub ListenForSyslogs(ByVal Porta As Integer)
        ' Binds a UDP socket, loads the administrator list once, then handles datagrams one at a
        ' time on this thread. Each datagram is decoded, copied to the debug log when IsDebug is
        ' set, and passed to FillLog. The loop ends when the watched Windows service reports
        ' Stopped, or when any exception escapes; both paths close the socket. The zero port in
        ' ipEnd is only a starting value, because Receive overwrites ipEnd with each sender.
        Dim ipEnd As New Net.IPEndPoint( _
        Net.IPAddress.Any, 0)

        ' A non-numeric PortaSys value fails when converted at the call in blog_Load. A port
        ' already in use makes this constructor throw before the Try below. Both cases reach
        ' blog_Load's handler.
        Dim sock As New Net.Sockets.UdpClient(Porta)
        Dim pkt As String
        Dim buf As Byte()
        Dim sFromIp As String
        Try
            Dim qs As String = "select UTENTE, NOMINATIVO from AMMINISTRATORI where  WUTENTE = ?"
            ' Loaded for the configured account. On failure the error is logged and listening
            ' continues with dtAmministratori unchanged (Nothing on a first run); CercaAdminDS
            ' then catches its own exception and reports no administrator.
            dsAmministratori = DBDA.OttieniDataSet(qs, False, DBDA.OttieniParametro("WUTENTE", UtenteBlog))
            dtAmministratori = dsAmministratori.Tables(0)
        Catch ex As Exception
            ScriviTxt(Traduci("main.admins", LinguaAttiva) & ex.Message)
        End Try
        Try
            ScriviTxt(Traduci("syslog.avvio", LinguaAttiva) & Porta)
            Do
                ' A new controller is built and disposed for each packet. Refresh makes Status
                ' reflect the service's current state.
                Dim scoServizio As New ServiceController("JalleRiaService")
                scoServizio.Refresh()
                ' Blocks until a datagram arrives, so a stopped service is noticed only when the
                ' next packet comes in. ipEnd receives the sender's address.
                buf = sock.Receive(ipEnd)
                If Debugger.IsAttached Then
                    ' With a debugger attached, the received bytes are ignored and a fixed sample
                    ' line is parsed instead, so every packet runs the same parsing path.
                    pkt = "14/06/2022 12:11:09 - <85>Jun 14 11:22:27 testhost sshd[22467]: pam_unix(sshd:auth): authentication failure; logname= uid=0 euid=0 tty=ssh ruser= rhost=192.168.113.4  user=testuser"
                Else
                    ' Encoding.ASCII turns every byte above 127 into '?', so non-ASCII user names
                    ' reach FillLog altered.
                    pkt = Encoding.ASCII.GetString(buf)    ' //Convert it into a string
                End If
                sFromIp = ipEnd.Address.ToString
                If IsDebug Then
                    ScriviDebug(pkt)
                End If
                ' The packet that wakes the loop after a stop is discarded without being parsed.
                If scoServizio.Status = ServiceControllerStatus.Stopped Then
                    scoServizio.Dispose()
                    sock.Close()
                    Exit Sub
                Else
                    ' Synchronous: while FillLog runs, further datagrams wait in the socket's
                    ' receive buffer.
                    FillLog(pkt, sFromIp)
                End If
                scoServizio.Dispose()
                pkt = ""
            Loop
        Catch ex As Exception
            ' Any exception, including one from Receive, ends listening for good; control returns
            ' to blog_Load, which exits the application.
            sock.Close()
            ScriviTxt(ex.Message & " ListenForSysLog")
        End Try
    End Sub


    ''' <summary>
    ''' Builds a file name from the prefix, the current hour, minute, second and millisecond, and a
    ''' random number from 100 to 998 (Next excludes 999). The parts are not zero-padded. Example:
    ''' prefix h1 at 09:05:03.042 with random 517 gives h195342517.xml.
    ''' </summary>
    Function CreaNomeFile(prefisso As String) As String
        Dim NomeFile As String = String.Empty
        Dim r As Random = New Random
        Dim RandDomInt As Integer = r.Next(100, 999)

        NomeFile = prefisso & Date.Now.Hour & Date.Now.Minute & Date.Now.Second & Date.Now.Millisecond.ToString & RandDomInt & ".xml"

        Return NomeFile
    End Function

    ''' <summary>
    ''' Turns one syslog line into at most one LogItem file. After the text is normalized, a long
    ''' cascade of blocks each recognizes one message family by fixed substrings. A block fills find
    ''' (the user), idevento, payload (the label) and xIp; the code pairs 540 with login labels, 552
    ''' with failures and 538 with logouts. Most blocks run only while find is empty, so the first
    ''' family yielding a user wins; a few run unconditionally and overwrite. Any exception, such as
    ''' Strings.Right given a negative length when an expected keyword is absent, abandons the
    ''' packet and is logged with " FillLog".
    ''' </summary>
    Private Sub FillLog(ByVal sSyslog As String, ByVal sFromIp As String)
        Try

            ' Stays "0" in the record when no block recognizes an event type.
            Dim idevento As String = "0"
            Dim payload As String = String.Empty
            ' Each packet gets its own file under tmp in the startup folder; the folder is created
            ' on first use.
            Dim dirname As String = Application.StartupPath & "\tmp\"
            If Not Directory.Exists(dirname) Then
                Directory.CreateDirectory(dirname)
            End If

            ' Named after the sender address through CreaNomeFile. The file itself appears only if
            ' ScriviXml is reached.
            Dim FileNameXml As String = dirname & CreaNomeFile(sFromIp)
            Dim xIp As String = String.Empty
            ' Becomes 1 when a user is found, or when a specific block marks the event itself.
            ' Only records that end with 1 are written.
            Dim IsLogin As Byte = 0

            ' vbNewLine is CR+LF, so only that pair is removed. A lone CR stays, and
            ' CercaInMessaggio later cuts its search at the first CR.
            sSyslog = sSyslog.Replace(vbNewLine, "")
            ' Drops everything up to the first '>', so "<85>jun 14 ..." becomes "jun 14 ...". With
            ' no '>', InStr gives 0 and Mid starts at 1, keeping the whole line.
            sSyslog = Mid(sSyslog, InStr(sSyslog, ">") + 1, Len(sSyslog))
            ' Every later test matches lower-case literals, so the line is lower-cased once here.
            ' Stored user names and addresses are therefore lower case.
            sSyslog = LCase(Trim(sSyslog))

            ' The first "id=" anywhere wins, even inside "uid=" or "euid=". For "... uid=0 euid=0
            ' ..." the steps give "id=0 euid=0 ...", then "id=0", then "0". That single character
            ' fails the 3 to 20 length rule below, so the sender address is used.
            Dim ID As String = CercaInMessaggio(sSyslog, "id=", "id=")
            ID = GetStringa(ID, " ")
            ID = GetStringaLeft(ID, "=")
            If ID = "" Or ID.Length < 3 Or ID.Length > 20 Then
                ID = sFromIp
            End If

            'UPS
            Dim find As String = String.Empty
            ' UPS lines: the code is the text after the last 'x' in the line, upper-cased, up to
            ' the next space. Example: "ups: code 0x0109 on battery" gives "0109 ON BATTERY", then
            ' "0109", which maps to "UPS: Battery ON". An unlisted code leaves payload empty, and
            ' the cat=/proto= fallback fills it later. find stays empty, so later blocks still
            ' run.
            If find = "" Then
                If InStr(sSyslog, "ups:") > 0 Then
                    find = "UPS"
                    idevento = "800"
                    Dim codice As String = GetStringaLeft(sSyslog, "x").TrimStart.ToUpper
                    codice = GetStringa(codice, " ")
                    Select Case codice
                        Case "0137"
                            payload = "UPS: Self Test"
                        Case "0105"
                            payload = "UPS: Self Test"
                        Case "0109"
                            payload = "UPS: Battery ON"
                        Case "010B"
                            payload = "UPS: Battery ON"
                        Case "010A"
                            payload = "UPS: Power"
                        Case "010C"
                            payload = "UPS: Power"
                        Case "0107"
                            payload = "UPS: Low Support"
                        Case "0108"
                            payload = "UPS: Support OK"
                        Case "010F"
                            payload = "UPS: Low Support"
                    End Select
                End If
            End If

            'NEL CASO MIGLIORATO
            If find = "" Then
                ' Takes the text from the first "for " to the end, and extracts a user only when
                ' it contains " '"; otherwise find is reset so later blocks still run. Example:
                ' "... for 'bob' granted access" gives "'bob' granted access". Removing the last
                ' 14 characters (the length of "granted access") gives "'bob' ", and stripping
                ' quotes and trimming gives bob.
                find = CercaInMessaggio(sSyslog, "for ", "")
                If InStr(find, " '") > 0 Then
                    find = CercaInMessaggio(sSyslog, " '", "").TrimStart
                    If InStr(find, "not known") > 0 Then
                        find = GetStringa(find, " ")
                        idevento = "552"
                    End If
                    ' Tested on the whole line, not on find, so failure text anywhere in the line
                    ' cuts find at its first space and sets 552.
                    If InStr(sSyslog, "failed") > 0 Then
                        find = GetStringa(find, " ")
                        idevento = "552"
                    End If
                    If InStr(find, "granted access") > 0 Then
                        find = find.Remove(find.Length - 14, 14)
                        idevento = "540"
                    End If
                    If InStr(sSyslog, "accepted password") > 0 Then
                        idevento = "540"
                    End If
                    If InStr(sSyslog, "authentication succeeds") > 0 Then
                        find = GetStringa(find, " ")
                        idevento = "540"
                    End If
                    find = find.Replace("'", "").Trim
                Else
                    find = ""
                End If
            End If

            'NEL CASO DI CHECK POINT
            If find = "" Then
                ' For "retrieveuser:" lines the user is the first word after "for user ", so "...
                ' for user alice (realm)" gives alice. idevento changes only on "successful
                ' authentication".
                If InStr(sSyslog, "retrieveuser:") > 0 Then
                    find = CercaInMessaggio(sSyslog, "for user ", "")
                    find = find.Replace("for user ", "")
                    find = GetStringa(find, " ")
                    If InStr(sSyslog, "successful authentication") > 0 Then
                        idevento = "540"
                    End If
                End If
            End If

            'SAMBA
            If find = "" Then
                ' Samba audit lines: the user is the text between "users:" and the next comma.
                ' "users: carol, ..." gives " carol", and the last-word step of the first generic
                ' pass below removes the leading space. Later tests override earlier ones, so a
                ' line with both "login fail" and "action: add" ends as 540 with "Samba Add File".
                ' Guest logins do not change the event.
                If InStr(sSyslog, "connection type: samba") > 0 Then
                    find = CercaInMessaggio(sSyslog, "users:", "").TrimStart
                    find = GetStringa(find, ",")
                    find = find.Replace("users:", "")
                    If InStr(sSyslog, "login fail") > 0 Then
                        idevento = "552"
                        payload = "Samba Fail"
                    End If
                    If InStr(sSyslog, "action: add") > 0 Then
                        idevento = "540"
                        payload = "Samba Add File"
                    End If
                    If InStr(sSyslog, "action: delete") > 0 Then
                        idevento = "540"
                        payload = "Samba Delete File"
                    End If
                    If InStr(sSyslog, "login success") > 0 Then
                        If InStr(sSyslog, "guest") = 0 Then
                            idevento = "540"
                            payload = "Samba Login"
                        End If
                    End If
                    If InStr(sSyslog, "action: rename") <> 0 Then
                        idevento = "540"
                        payload = "Samba Rename File"
                    End If

                End If
            End If

            ' Key=value firewall lines that carry both logdesc= and eventtime=: the user is the
            ' value of the first user= token, so "user=bob srcip=..." gives "user=bob", then bob.
            ' The phrase tests run in order, so a later match replaces the label set by an earlier
            ' one.
            If find = "" Then
                If InStr(sSyslog, "logdesc=") > 0 And InStr(sSyslog, "eventtime=") > 0 Then
                    find = CercaInMessaggio(sSyslog, "user=", "")
                    find = GetStringa(find, " ").Trim
                    find = GetStringaLeft(find, "=")
                    If InStr(sSyslog, "logout successful") > 0 Then
                        idevento = "538"
                        payload = "Firewall Logout"
                    End If
                    If InStr(sSyslog, "login successful") > 0 Then
                        idevento = "540"
                        payload = "Firewall Login"
                    End If
                    If InStr(sSyslog, "configuration changed") > 0 Then
                        idevento = "540"
                        payload = "Firewall Config Change"
                    End If
                    If InStr(sSyslog, "activation failed") > 0 Then
                        idevento = "552"
                        payload = "Firewall Fail"
                    End If
                    If InStr(sSyslog, "ssl vpn tunnel up") > 0 Then
                        idevento = "540"
                        payload = "VPN: Login"
                    End If
                    If InStr(sSyslog, "authentication logout") > 0 Then
                        idevento = "538"
                        payload = "VPN: Logout"
                    End If
                    If InStr(sSyslog, "admin logout successful") > 0 Then
                        idevento = "538"
                        payload = "Firewall: Logout"
                    End If
                    ' "https(h1)" gives "https(h1" and then h1. Otherwise spaces are removed and
                    ' the text after the last colon of the "ip:" segment is used, e.g. "ip:h1"
                    ' gives h1.
                    If InStr(sSyslog, "https(") > 0 Then
                        xIp = CercaInMessaggio(sSyslog, "https(", "")
                        xIp = GetStringa(xIp, ")").Trim
                        xIp = GetStringaLeft(xIp, "(")
                    Else

                        xIp = CercaInMessaggio(sSyslog.Replace(" ", ""), "ip:", "ip:")
                        xIp = GetStringaLeft(xIp, ":").Trim
                    End If


                End If
            End If

            'SSH E VPN SU FIREWALL
            If InStr(sSyslog, "log_type=event") > 0 And InStr(sSyslog, "log_component=cli") > 0 Then
                ' Not guarded by find = "", so any line with log_type=event and log_component=cli
                ' replaces whatever user earlier blocks found. Example: "user_name=admin
                ' status=failed" gives "user_name=admin", then admin, with 552.
                find = CercaInMessaggio(sSyslog, "user_name", "")
                find = GetStringa(find, " ").Trim
                find = GetStringaLeft(find, "=")
                If InStr(sSyslog, "status=failed") > 0 Then
                    idevento = "552"
                    payload = "Firewall SSH Fail"
                End If
                If InStr(sSyslog, "status=successful") > 0 Then
                    idevento = "540"
                    payload = "Firewall SSH Access"
                End If
            End If

            If InStr(sSyslog, "log_type=event") > 0 And InStr(sSyslog, "log_component=ssl") > 0 Then
                ' Same unguarded extraction for log_component=ssl. It runs after the cli block, so
                ' a line naming both components ends with the ssl labels.
                find = CercaInMessaggio(sSyslog, "user_name", "")
                find = GetStringa(find, " ").Trim
                find = GetStringaLeft(find, "=")
                If InStr(sSyslog, "status=failed") > 0 Then
                    idevento = "552"
                    payload = "Firewall VPN Fail"
                End If
                If InStr(sSyslog, "status=successful") > 0 Then
                    idevento = "540"
                    payload = "Firewall VPN Access"
                End If
            End If

            'SSH PC
            If find = "" Then
                ' GetStringaLeft("=") is applied twice; the second pass changes the result only if
                ' the value itself contained '='. Example: "username=bob,ip: h1" gives
                ' "username=bob" and then bob. The address comes from the space-free "ip:h1",
                ' after its last colon.
                If InStr(sSyslog, "loginok(s)") > 0 Then
                    find = CercaInMessaggio(sSyslog, "username=", "")
                    find = GetStringa(find, ",").Trim
                    find = GetStringaLeft(find, "=")
                    find = GetStringaLeft(find, "=")
                    If InStr(sSyslog, "user logged in successfully") > 0 Then
                        idevento = "540"
                        payload = "SSH Login"
                    End If
                    xIp = CercaInMessaggio(sSyslog.Replace(" ", ""), "ip:", "ip:")
                    xIp = GetStringaLeft(xIp, ":").Trim
                End If
            End If

            'SSH PC
            If find = "" Then
                ' Same shape as the loginok(s) block, for logout(s) lines; 538 is set only when
                ' the text says the logout succeeded.
                If InStr(sSyslog, "logout(s)") > 0 Then
                    find = CercaInMessaggio(sSyslog, "username=", "")
                    find = GetStringa(find, ",").Trim
                    find = GetStringaLeft(find, "=")
                    find = GetStringaLeft(find, "=")
                    If InStr(sSyslog, "user logout successfully") > 0 Then
                        idevento = "538"
                        payload = "SSH: LogOut"
                    End If
                    xIp = CercaInMessaggio(sSyslog.Replace(" ", ""), "ip:", "ip:")
                    xIp = GetStringaLeft(xIp, ":").Trim
                End If
            End If

            'SSH PC
            If find = "" Then
                ' Same shape for login(s) lines. None of the three tags contains another, so their
                ' order does not change which block matches.
                If InStr(sSyslog, "login(s)") > 0 Then
                    find = CercaInMessaggio(sSyslog, "username=", "")
                    find = GetStringa(find, ",").Trim
                    find = GetStringaLeft(find, "=")
                    find = GetStringaLeft(find, "=")
                    If InStr(sSyslog, "the user succeeded in logging") > 0 Then
                        idevento = "540"
                        payload = "SSH Login"
                    End If
                    xIp = CercaInMessaggio(sSyslog.Replace(" ", ""), "ip:", "ip:")
                    xIp = GetStringaLeft(xIp, ":").Trim
                End If
            End If

            'SSH PC
            If find = "" Then
                ' Closed-SSH lines carry no user here. find stays empty, so later blocks may still
                ' set one; the 538 and the address set here stay unless something overwrites them.
                If InStr(sSyslog, "ssh_connect_closed(s)") > 0 Then
                    If InStr(sSyslog, "ssh connect was closed") > 0 Then
                        idevento = "538"
                        payload = "SSH: LogOut"
                    End If
                    xIp = CercaInMessaggio(sSyslog.Replace(" ", ""), "ip:", "ip:")
                    xIp = GetStringaLeft(xIp, ":").Trim
                End If
            End If

            'LOGOFF
            If find = "" Then
                ' Lines with log_component=gui: status chooses 540 or 552, and reason=logout,
                ' tested last, turns either into 538.
                If InStr(sSyslog, "log_component=gui") > 0 Then
                    find = CercaInMessaggio(sSyslog, "user_name=", "")
                    find = GetStringa(find, " ").Trim
                    find = GetStringaLeft(find, "=")
                    If InStr(sSyslog, "status=successful") > 0 Then
                        idevento = "540"
                        payload = "Firewall Login"
                    End If
                    If InStr(sSyslog, "status=failed") > 0 Then
                        idevento = "552"
                        payload = "Firewall Fail"
                    End If
                    If InStr(sSyslog, "reason=logout") > 0 Then
                        idevento = "538"
                        payload = "Firewall: LogOut"
                    End If
                    xIp = CercaInMessaggio(sSyslog.Replace(" ", ""), "ip:", "ip:")
                    xIp = GetStringaLeft(xIp, ":").Trim
                End If
            End If


            'LOGOFF
            If find = "" Then
                ' Same status/reason pattern for the "my account authentication" component.
                If InStr(sSyslog, "log_component=my account authentication") > 0 Then
                    find = CercaInMessaggio(sSyslog, "user_name=", "")
                    find = GetStringa(find, " ").Trim
                    find = GetStringaLeft(find, "=")
                    If InStr(sSyslog, "status=successful") > 0 Then
                        idevento = "540"
                        payload = "Firewall Login"
                    End If
                    If InStr(sSyslog, "status=failed") > 0 Then
                        idevento = "552"
                        payload = "Firewall Fail"
                    End If
                    If InStr(sSyslog, "reason=logout") > 0 Then
                        idevento = "538"
                        payload = "Firewall LogOut"
                    End If
                    xIp = CercaInMessaggio(sSyslog.Replace(" ", ""), "ip:", "ip:")
                    xIp = GetStringaLeft(xIp, ":").Trim
                End If
            End If

            'LOGOFF
            If find = "" Then
                ' For firewall authentication, auth_client=sslvpn switches the label to "VPN
                ' Login" for both success and failure; only idevento (540 or 552) tells them
                ' apart.
                If InStr(sSyslog, "log_component=firewall authentication") > 0 Then
                    find = CercaInMessaggio(sSyslog, "user_name=", "")
                    find = GetStringa(find, " ").Trim
                    find = GetStringaLeft(find, "=")
                    If InStr(sSyslog, "status=successful") > 0 Then
                        idevento = "540"
                        If InStr(sSyslog, "auth_client=sslvpn") > 0 Then
                            payload = "VPN Login"
                        Else
                            payload = "Firewall Login"
                        End If
                    End If
                    If InStr(sSyslog, "status=failed") > 0 Then
                        idevento = "552"
                        If InStr(sSyslog, "auth_client=sslvpn") > 0 Then
                            payload = "VPN Login"
                        Else
                            payload = "Firewall Fail"
                        End If
                    End If
                    If InStr(sSyslog, "reason=logout") > 0 Then
                        idevento = "538"
                        payload = "Firewall LogOut"
                    End If
                    xIp = CercaInMessaggio(sSyslog.Replace(" ", ""), "ip:", "ip:")
                    xIp = GetStringaLeft(xIp, ":").Trim
                End If
            End If

            'LOGOFF
            If find = "" Then
                ' For log_component=ssl lines not already handled by the unguarded ssl block,
                ' status=established marks success.
                If InStr(sSyslog, "log_component=ssl") > 0 Then
                    find = CercaInMessaggio(sSyslog, "user_name=", "")
                    find = GetStringa(find, " ").Trim
                    find = GetStringaLeft(find, "=")
                    If InStr(sSyslog, "status=established") > 0 Then
                        idevento = "540"
                        payload = "VPN Remote Login"
                    End If
                    If InStr(sSyslog, "status=failed") > 0 Then
                        idevento = "552"
                        payload = "VPN Remote Fail"
                    End If
                    If InStr(sSyslog, "reason=logout") > 0 Then
                        idevento = "538"
                        payload = "Firewall LogOut"
                    End If
                    xIp = CercaInMessaggio(sSyslog.Replace(" ", ""), "ip:", "ip:")
                    xIp = GetStringaLeft(xIp, ":").Trim
                End If
            End If


            'LOGOFF
            If find = "" Then
                ' IPsec lines: the value stored as user is the connection name, so
                ' "connectionname=site_a status=established" gives site_a.
                If InStr(sSyslog, "log_component=ipsec") > 0 Then
                    find = CercaInMessaggio(sSyslog, "connectionname=", "")
                    find = GetStringa(find, " ").Trim
                    find = GetStringaLeft(find, "=")
                    If InStr(sSyslog, "status=established") > 0 Then
                        idevento = "540"
                        payload = "IPsec Login"
                    End If
                    If InStr(sSyslog, "status=failed") > 0 Then
                        idevento = "552"
                        payload = "IPsec Fail"
                    End If
                    If InStr(sSyslog, "reason=logout") > 0 Then
                        idevento = "538"
                        payload = "IPsec LogOut"
                    End If
                    xIp = CercaInMessaggio(sSyslog.Replace(" ", ""), "ip:", "ip:")
                    xIp = GetStringaLeft(xIp, ":").Trim
                End If
            End If

            'LOGOFF
            If find = "" Then
                ' Postgres lines: the user is the first user= value, so "connection authorized:
                ' user=bob database=x" gives bob. Disconnection is tested second, so a line
                ' matching both ends as a logoff.
                If InStr(sSyslog, "postgres[") > 0 Then
                    If InStr(sSyslog, "connection authorized") > 0 Then
                        find = CercaInMessaggio(sSyslog, "user=", "").TrimStart
                        find = GetStringa(find, " ")
                        find = GetStringaLeft(find, "=")
                        payload = "PostGres: Login"
                        idevento = "540"
                    End If
                    If InStr(sSyslog, "disconnection") > 0 Then
                        find = CercaInMessaggio(sSyslog, "user=", "").TrimStart
                        find = GetStringa(find, " ")
                        find = GetStringaLeft(find, "=")
                        payload = "PostGres: Logoff"
                        idevento = "538"
                    End If
                End If
            End If

            'Admin e http/s (Web API)
            If find = "" Then
                ' Web-admin lines: the user follows "admin user=", and the address is the src=
                ' value before its port, so "src=h1:443" gives "src=h1" and then h1. "failed login
                ' attempt" is tested after the login/logout choice and wins.
                If InStr(sSyslog, "from http/https") > 0 Then
                    find = CercaInMessaggio(sSyslog, "admin user=", "").TrimStart
                    find = GetStringa(find, " ")
                    find = GetStringaLeft(find, "=")
                    xIp = CercaInMessaggio(sSyslog, "src=", "src=").TrimStart
                    xIp = GetStringa(xIp, ":")
                    xIp = GetStringaLeft(xIp, "=")
                    If InStr(sSyslog, "logged in") > 0 Then
                        payload = "Firewall: Login"
                        idevento = "540"
                    ElseIf InStr(sSyslog, "logged out") > 0 Then
                        payload = "Firewall: Logoff"
                        idevento = "538"
                    End If
                    If InStr(sSyslog, "failed login attempt") > 0 Then
                        payload = "Firewall: Fail"
                        idevento = "552"
                    End If
                End If
            End If

            'Admin e firewall
            If find = "" Then
                ' Lines with device=sfw: Strings.Right(len-7) removes the seven characters of
                ' "src_ip:", so "src_ip:h1 dst..." gives h1. If a space follows the colon,
                ' GetStringa returns empty, because the delimiter is then the first character. On
                ' failure the user comes from the text after "status=failed=".
                If InStr(sSyslog, "device=sfw") > 0 Then
                    If InStr(sSyslog, "status=successful") > 0 Then
                        find = CercaInMessaggio(sSyslog, "user_name=", "").TrimStart
                        find = GetStringa(find, " ")
                        find = GetStringaLeft(find, "=")
                        xIp = CercaInMessaggio(sSyslog, "src_ip:", "src_ip:").TrimStart
                        If Len(xIp) > 7 Then
                            xIp = Strings.Right(xIp, Len(xIp) - 7)
                        End If
                        xIp = GetStringa(xIp, " ")
                        If InStr(sSyslog, "logged in") > 0 Then
                            payload = "Firewall: Login"
                            idevento = "540"
                        ElseIf InStr(sSyslog, "logged out") > 0 Then
                            payload = "Firewall: Logoff"
                            idevento = "538"
                        End If
                    End If

                    If InStr(sSyslog, "status=failed") > 0 Then
                        find = CercaInMessaggio(sSyslog, "status=failed=", "").TrimStart
                        find = GetStringa(find, " ")
                        find = GetStringaLeft(find, "=")
                        xIp = CercaInMessaggio(sSyslog, "src_ip:", "src_ip:").TrimStart
                        If Len(xIp) > 7 Then
                            xIp = Strings.Right(xIp, Len(xIp) - 7)
                        End If
                        xIp = GetStringa(xIp, " ")
                        payload = "Firewall: Fail"
                        idevento = "552"
                    End If
                End If
            End If

            If find = "" Then
                ' "unix/spb/root" lines: the user is the first word after ": user ", and the
                ' status phrase chooses 540 or 552.
                If InStr(sSyslog, "unix/spb/root") > 0 Then
                    find = CercaInMessaggio(sSyslog, ": user ", "")
                    find = find.Replace(": user ", "")
                    find = GetStringa(find, " ")
                    If InStr(sSyslog, "successfully authenticated") > 0 Then
                        idevento = "540"
                        payload = "Unix Login"
                    End If
                    If InStr(sSyslog, "failed to authenticate") > 0 Then
                        idevento = "552"
                        payload = "Unix Fail"
                    End If
                End If
            End If

            ' NAS lines: the user lies between the last '[' before the first ']' and that ']'.
            ' "user [bob] logged in successfully" gives "user [bob" and then bob.
            If find = "" Then
                If InStr(sSyslog, "logged in successfully") > 0 Then
                    find = GetStringa(sSyslog, "]")
                    find = GetStringaLeft(find, "[")
                    idevento = "540"
                    payload = "Nas: LogIn"
                ElseIf InStr(sSyslog, "logged out successfully") > 0 Then
                    find = GetStringa(sSyslog, "]")
                    find = GetStringaLeft(find, "[")
                    idevento = "538"
                    payload = "Nas: LogOut"
                ElseIf InStr(sSyslog, "failed to log") > 0 Then
                    find = GetStringa(sSyslog, "]")
                    find = GetStringaLeft(find, "[")
                    idevento = "552"
                    payload = "Nas: Fail"
                End If
            End If


            ' Same as the retrieveuser block above; it runs only when that block left find empty.
            If find = "" Then
                If InStr(sSyslog, "retrieveuser:") > 0 Then
                    find = CercaInMessaggio(sSyslog, "for user ", "")
                    find = find.Replace("for user ", "")
                    find = GetStringa(find, " ")
                    If InStr(sSyslog, "successful authentication") > 0 Then
                        idevento = "540"
                    End If
                End If
            End If

            ' Strings.Right(len-6) drops "user " plus one more character. In "user 'bob'
            ' authenticated" that extra character is the opening quote, giving "bob'
            ' authenticated" and then bob.
            If find = "" Then
                If InStr(sSyslog, "openvpn") > 0 Then
                    find = CercaInMessaggio(sSyslog, "user ", "")
                    find = Strings.Right(find, Len(find) - 6)
                    find = GetStringa(find, "'")
                    idevento = "540"
                    payload = "OpenVPN: Access"
                End If
            End If
            If find = "" Then
                ' Strings.Right(len-5) drops exactly "user ", so "user admin logged in via winbox"
                ' gives admin.
                If InStr(sSyslog, "winbox") > 0 Then
                    find = CercaInMessaggio(sSyslog, "user ", "")
                    find = Strings.Right(find, Len(find) - 5)
                    find = GetStringa(find, " ")
                    If InStr(sSyslog, "logged in") > 0 Then
                        idevento = "540"
                        payload = "WinBox: LogIn"
                    End If
                    If InStr(sSyslog, "logged out") > 0 Then
                        idevento = "538"
                        payload = "WinBox: LogOut"
                    End If
                End If
            End If

            If find = "" Then
                ' Strings.Right(len-8) drops "account ", so "account bob logged in" gives bob. The
                ' text "openvpn" does not contain "ovpn", so the two blocks match different lines.
                If InStr(sSyslog, "ovpn") > 0 Then
                    find = CercaInMessaggio(sSyslog, "account ", "")
                    find = Strings.Right(find, Len(find) - 8)
                    find = GetStringa(find, " ")
                    If InStr(sSyslog, "logged in") > 0 Then
                        idevento = "540"
                        payload = "Ovpn: LogIn"
                    End If
                    If InStr(sSyslog, "logged out") > 0 Then
                        idevento = "538"
                        payload = "Ovpn: LogOut"
                    End If
                End If
            End If

            ' Takes the line up to its first comma, removes 10 characters (" logged in") and keeps
            ' the last word. "vpn: bob logged in, x" gives "vpn: bob logged in", then "vpn: bob",
            ' then bob. The logout form removes 11 characters (" logged out").
            If find = "" Then
                If InStr(sSyslog, "logged in,") > 0 Then
                    find = GetStringa(sSyslog, ",")
                    find = Strings.Left(find, Len(find) - 10)
                    find = GetStringaLeft(find, " ")
                    idevento = "540"
                    payload = "vpn: LogIn"
                Else
                    If InStr(sSyslog, "logged out,") > 0 Then
                        find = GetStringa(sSyslog, ",")
                        find = Strings.Left(find, Len(find) - 11)
                        find = GetStringaLeft(find, " ")
                        idevento = "538"
                        payload = "vpn: LogOut"
                    End If
                End If
            End If

            'LOGOFF

            If find = "" Then
                ' Matching and user extraction use the line with spaces removed. After "access:"
                ' the 7 characters of that keyword are dropped, and the user runs to the next
                ' colon. For the address, "share:" is rewritten so its colon is not taken as the
                ' last one; the address is the first word after the last remaining colon.
                If InStr(sSyslog.Replace(" ", ""), "notice:access") > 0 Then
                    find = CercaInMessaggio(sSyslog.Replace(" ", ""), "access:", "")
                    If find <> "" Then
                        find = Strings.Right(find, find.Length - 7)
                        find = GetStringa(find, ":")
                    End If
                    If InStr(sSyslog, "logged in") > 0 Then
                        idevento = "540"
                    End If
                    If InStr(sSyslog, "logged out") > 0 Then
                        idevento = "538"
                    End If
                    If InStr(sSyslog, "user failed") > 0 Then
                        idevento = "552"
                    End If
                    xIp = GetStringaLeft(sSyslog.Replace("share:", "share*"), ":").TrimStart
                    xIp = GetStringa(xIp, " ")
                End If
            End If

            If find = "" Then
                ' goresume lines: the user is the last word of the line, and the address is the
                ' first word after "client ". gosuspend lines: the stored user is the word after
                ' "with id ". Both tests run, so a line matching both keeps the suspend values.
                If InStr(sSyslog, "goresume-session") > 0 Then
                    If InStr(sSyslog, "successfully resumed") > 0 Then
                        find = GetStringaLeft(sSyslog, " ")
                        xIp = CercaInMessaggio(sSyslog, "client ", "").TrimStart
                        xIp = xIp.Replace("client ", "")
                        xIp = GetStringa(xIp, " ")
                        idevento = "540"
                    End If
                End If
                If InStr(sSyslog, "gosuspend-session") > 0 Then
                    If InStr(sSyslog, "suspended successfully") > 0 Then
                        find = CercaInMessaggio(sSyslog, "with id ", "").TrimStart
                        find = find.Replace("with id ", "")
                        find = GetStringa(find, " ")
                        idevento = "538"
                    End If
                End If
            End If

            ' The event comes from the logged in/out phrases. Right(len-16) removes "management
            ' user " and Right(len-9) removes "vpn user ", so "management user admin from x" gives
            ' admin.
            If find = "" Then
                If InStr(sSyslog, "logged in") > 0 Then
                    idevento = "540"
                End If
                If InStr(sSyslog, "logged out") > 0 Then
                    idevento = "538"
                End If
                If InStr(sSyslog, "management user") > 0 Then
                    find = CercaInMessaggio(sSyslog, "management user", "").TrimStart
                    find = Strings.Right(find, Len(find) - 16)
                    find = GetStringa(find, " ")
                    payload = "WatchGuard: Management"
                End If
                If InStr(sSyslog, "vpn user") > 0 Then
                    find = CercaInMessaggio(sSyslog, "vpn user", "").TrimStart
                    find = Strings.Right(find, Len(find) - 9)
                    find = GetStringa(find, " ")
                    payload = "WatchGuard: VPN"
                End If
            End If


            'Note
            'root@pam
            'Fa un casino con immagini di proxmox
            If find <> "" Then
                ' First generic pass over a found user. Any " root" inside collapses it to root;
                ' otherwise only the last word is kept, and over 50 characters clears it. The
                ' keyword tests then overwrite idevento in order, so the last match wins: a line
                ' with "failed" and "opened" ends as 540.
                If InStr(find, " root") > 0 Then
                    find = "root"
                End If
                find = GetStringaLeft(find, " ")
                If find.Length > 50 Then
                    find = ""
                End If

                If InStr(sSyslog, "fails") > 0 Then
                    idevento = "552"
                End If

                If InStr(sSyslog, "failed") > 0 Then
                    idevento = "552"
                End If

                If InStr(sSyslog, "closed") > 0 Then
                    idevento = "538"
                End If

                If InStr(sSyslog, "successful") > 0 Then
                    idevento = "540"
                End If

                If InStr(sSyslog, "opened") > 0 Then
                    idevento = "540"
                End If

            End If


            'NEL CASO DI QNAP
            If find = "" Then
                ' Once the line contains "user =", find keeps that raw tail even without
                ' "authentication successful", so every later find = "" block is skipped. On
                ' success, the text before the first colon loses its last 3 characters, and only
                ' its last word is kept.
                find = CercaInMessaggio(sSyslog, "user =", "")
                If InStr(sSyslog, "authentication successful") > 0 Then
                    idevento = "540"
                    find = GetStringa(find, ":")
                    If find <> "" Then
                        find = find.Remove(find.Length - 3, 3)
                        find = GetStringaLeft(find, " ")
                    End If
                End If
            End If


            If find = "" Then
                ' Same effect for "user '": find is non-empty whenever that text exists. Only
                ' running-config lines get the quoted user extracted, so "user 'admin' ..." gives
                ' "admin' ..." and then admin.
                find = CercaInMessaggio(sSyslog, "user '", "")
                If InStr(sSyslog, "running-config") > 0 Then
                    idevento = "540"
                    find = find.Replace("user '", "")
                    find = GetStringa(find, "'")
                End If
            End If

            If find = "" Then
                If InStr(sSyslog, "draytek:") > 0 Then
                    ' DrayTek lines: failure is tested after success, and "fail" matches any
                    ' failure wording. On failure the user is the text between the last colon and
                    ' the first '[' of the part after "from ip:".
                    find = CercaInMessaggio(sSyslog, "from ip", "")
                    If InStr(sSyslog, "login success") > 0 Then
                        idevento = "540"
                        find = GetStringaLeft(find, "[")
                        find = GetStringa(find, "]")
                        payload = "SysLog: login"
                    End If
                    If InStr(sSyslog, "fail") > 0 Then
                        idevento = "552"
                        find = CercaInMessaggio(sSyslog, "from ip:", "")
                        find = GetStringa(find, "[")
                        find = GetStringaLeft(find, ":")
                        find = find.Trim
                        If InStr(sSyslog, "invalid password") > 0 Then
                            payload = "SysLog: invalid password"
                        End If
                    End If
                End If
            End If

            If find = "" Then
                ' sshd lines: each test may replace find, so the last matching phrase decides.
                ' "failed password for root from h1" gives "for root from h1", then "root from
                ' h1", then root. systemd-logind session lines keep the last word of the line,
                ' prefixed with "Session " on removal.
                If InStr(sSyslog, "sshd") > 0 Then
                    If InStr(sSyslog, "not known") > 0 Then
                        find = GetStringa(find, " ")
                        idevento = "552"
                        payload = "Syslog: Fail"
                    End If
                    If InStr(sSyslog, "invalid user") > 0 Then
                        find = CercaInMessaggio(sSyslog, "invalid user ", "")
                        find = find.Replace("invalid user ", "")
                        find = GetStringa(find, " ")
                        idevento = "552"
                        payload = "Syslog: Fail"
                    End If
                    If InStr(sSyslog, "failed") > 0 Then
                        find = CercaInMessaggio(sSyslog, "for ", "")
                        find = find.Replace("for ", "")
                        find = GetStringa(find, " ")
                        idevento = "552"
                        payload = "Syslog: Fail"
                    End If
                    If InStr(sSyslog, "granted access") > 0 Then
                        If find <> "" Then
                            find = find.Remove(find.Length - 14, 14)
                            idevento = "540"
                            payload = "Syslog: Login"
                        End If
                    End If
                    If InStr(sSyslog, "accepted password") > 0 Then
                        find = CercaInMessaggio(sSyslog, "for ", "").Replace("for ", "")
                        find = GetStringa(find, " ")
                        idevento = "540"
                        payload = "Syslog: Login"
                    End If
                    If InStr(sSyslog, "authentication succeeds") > 0 Then
                        find = GetStringa(find, " ")

                        idevento = "540"
                        payload = "Syslog: Login"

                    End If
                    If InStr(sSyslog, "systemd-logind") > 0 Then
                        If InStr(sSyslog, "new session") > 0 Then
                            find = GetStringaLeft(sSyslog, " ")
                            idevento = "540"
                            payload = "Syslog: Login"
                        End If
                        If InStr(sSyslog, "removed session") > 0 Then
                            find = "Session " & GetStringaLeft(sSyslog, " ")
                            idevento = "538"
                            payload = "Syslog: Logoff"
                        End If
                    End If

                End If
            End If

            If find = "" Then
                ' Right(len-4) and Right(len-5) remove "for " and "from ". The multi-character
                ' keys make CercaInMessaggio return the text from the keyword to the line end.
                ' "accepted publickey for bob from h1 port 22" gives user bob and address h1.
                If InStr(sSyslog, "sshd") > 0 Then
                    If InStr(sSyslog, "authentication error") > 0 Then
                        find = CercaInMessaggio(sSyslog, "for ", "for ").TrimStart
                        find = Strings.Right(find, Len(find) - 4)
                        find = GetStringa(find, " ")
                        xIp = CercaInMessaggio(sSyslog, "from ", "from ").TrimStart
                        xIp = Strings.Right(xIp, Len(xIp) - 5)
                        xIp = GetStringa(xIp, " ")
                        payload = "SSH: Fail Access"
                        idevento = "552"
                    End If
                    If InStr(sSyslog, "keyboard-interactive") > 0 Then
                        find = CercaInMessaggio(sSyslog, "for ", "for ").TrimStart
                        find = Strings.Right(find, Len(find) - 4)
                        find = GetStringa(find, " ")
                        xIp = CercaInMessaggio(sSyslog, "from ", "from ").TrimStart
                        xIp = Strings.Right(xIp, Len(xIp) - 5)
                        xIp = GetStringa(xIp, " ")
                        payload = "SSH: Login"
                        idevento = "540"
                    End If
                    If InStr(sSyslog, "disconnected from authenticating") > 0 Then
                        find = CercaInMessaggio(sSyslog, "user ", "user ").TrimStart
                        find = Strings.Right(find, Len(find) - 5)
                        find = GetStringa(find, " ")
                        xIp = CercaInMessaggio(sSyslog, "ip:", "ip:").TrimStart
                        xIp = Strings.Right(xIp, Len(xIp) - 3)
                        payload = "SSH: Logoff"
                        idevento = "538"
                    End If
                    If InStr(sSyslog, "accepted publickey") > 0 Then
                        find = CercaInMessaggio(sSyslog, "for ", "for ").TrimStart
                        find = Strings.Right(find, Len(find) - 4)
                        find = GetStringa(find, " ")
                        xIp = CercaInMessaggio(sSyslog, "from ", "from ").TrimStart
                        xIp = Strings.Right(xIp, Len(xIp) - 5)
                        xIp = GetStringa(xIp, " ")
                        payload = "SSH: Login"
                        idevento = "540"
                    End If
                    If InStr(sSyslog, "session closed") > 0 Then
                        find = CercaInMessaggio(sSyslog, "user ", "user ").TrimStart
                        find = Strings.Right(find, Len(find) - 5)
                        find = GetStringa(find, " ")
                        xIp = CercaInMessaggio(sSyslog, "ip:", "ip:").TrimStart
                        xIp = Strings.Right(xIp, Len(xIp) - 3)
                        payload = "SSH: Logoff"
                        idevento = "538"
                    End If

                End If
            End If

            'VMWARE
            If find = "" Then
                ' VMware session events: the user is taken from "user " up to '@', minus the 5
                ' characters of "user ". "user admin@dom logged in" gives "user admin" and then
                ' admin. The address is the first word after the last '@'. Other vmware lines set
                ' IsLogin to 0.
                If InStr(sSyslog, "vmware") > 0 Then
                    If InStr(sSyslog, "vim.event.userloginsessionevent") > 0 Then
                        find = CercaInMessaggio(sSyslog, "user ", "user ").Trim
                        find = GetStringa(find, "@").Trim
                        find = Strings.Right(find, Len(find) - 5)
                        idevento = "540"
                        payload = "Vmware: Login"
                        IsLogin = 1
                        xIp = GetStringaLeft(sSyslog, "@")
                        xIp = GetStringa(xIp, " ").Trim
                    ElseIf InStr(sSyslog, "vim.event.userlogoutsessionevent") > 0 Then
                        find = CercaInMessaggio(sSyslog, "user ", "user ").Trim
                        find = GetStringa(find, "@").Trim
                        find = Strings.Right(find, Len(find) - 5)
                        idevento = "538"
                        payload = "Vmware: Logout"
                        IsLogin = 1
                        xIp = GetStringaLeft(sSyslog, "@")
                        xIp = GetStringa(xIp, " ").Trim

                    ElseIf InStr(sSyslog, "vim.event.generaluserevent") > 0 Then
                        find = CercaInMessaggio(sSyslog, "user]", "user]").Trim
                        find = Strings.Right(find, Len(find) - 5)
                        find = GetStringa(find, "]").Trim
                        find = GetStringaLeft(find, "[").Trim
                        idevento = "538"
                        payload = "Vmware: Logout"
                        IsLogin = 1
                        xIp = GetStringaLeft(sSyslog, ":")
                    Else
                        IsLogin = 0
                    End If
                End If
            End If

            ' systemd-logind lines: "new session 5 of user root." gives "root.", which the special
            ' case turns into root. "new seat seat0." gives seat0 once dots are removed. "removed
            ' session 5." gives "session 5." and then the word session.
            If find = "" Then
                If InStr(sSyslog, "systemd-logind") > 0 Then
                    If InStr(sSyslog, "new session") > 0 Then
                        find = CercaInMessaggio(sSyslog, "user ", "user ").Trim
                        find = Strings.Right(find, Len(find) - 5)
                        find = GetStringa(find, " ").Trim
                        find = GetStringaLeft(find, " ").Trim
                        If find = "root." Then
                            find = "root"
                        End If
                        idevento = "540"
                        payload = "Hyper-V: Login"
                        IsLogin = 1
                    ElseIf InStr(sSyslog, "new seat") > 0 Then
                        find = CercaInMessaggio(sSyslog, "seat ", "seat ").Trim
                        find = Strings.Right(find, Len(find) - 5)
                        find = GetStringa(find, " ").Trim
                        find = GetStringaLeft(find, " ").Trim
                        find = find.Replace(".", "")

                        idevento = "540"
                        payload = "Hyper-V: Login"
                        IsLogin = 1

                    ElseIf InStr(sSyslog, "removed session") > 0 Then
                        find = CercaInMessaggio(sSyslog, "removed ", "removed ").Trim
                        find = Strings.Right(find, Len(find) - 8)
                        find = GetStringa(find, " ").Trim
                        find = GetStringaLeft(find, " ").Trim
                        find = find.Replace(".", "")
                        idevento = "538"
                        payload = "Hyper-V: Logout"
                        IsLogin = 1
                    End If
                End If
            End If

            ' The 17 removed characters cover "client user:" plus five more, as in "client
            ' user:[3] 'bob'", which gives "bob'" and then bob. "client terminal:" uses 21 the
            ' same way. Any "connect" text, including "disconnect", gives 540.
            If find = "" Then
                If InStr(sSyslog, "oracle audit") > 0 Then
                    find = CercaInMessaggio(sSyslog, "client user:", "")
                    If find <> "" Then
                        find = Strings.Right(find, find.Length - 17)
                        find = GetStringa(find, "'")
                    End If
                    xIp = CercaInMessaggio(sSyslog, "client terminal:", "")
                    If xIp <> "" Then
                        xIp = Strings.Right(xIp, xIp.Length - 21)
                        xIp = GetStringa(xIp, "'")
                    End If
                    If InStr(sSyslog, "connect") > 0 Then
                        idevento = "540"
                    End If
                End If
            End If

            If find = "" Then
                If InStr(find, "for user") > 0 Then
                    find = find.Replace("for user ", "")
                    find = GetStringa(find, " ")
                    If find <> "" Then
                        If InStr(find, "not known") > 0 Then
                            find = GetStringa(find, " ")
                            idevento = "552"
                            payload = "Syslog: Fail"
                        End If
                        If InStr(find, "granted access") > 0 Then
                            find = find.Remove(find.Length - 14, 14)
                            idevento = "540"
                            payload = "Syslog: Login"
                        End If
                    End If
                    If InStr(sSyslog, "accepted password") > 0 Then
                        idevento = "540"
                        payload = "Syslog: Login"
                    End If
                    If InStr(sSyslog, "authentication succeeds") > 0 Then
                        find = GetStringa(find, " ")
                        idevento = "540"
                        payload = "Syslog: Login"
                    End If
                End If
            End If

            ' "ssh ruser=" has 10 characters but only 9 are removed, leaving the '=' so an empty
            ' value can be detected. "ssh ruser=bob rhost" gives "=bob" and then bob; "ssh ruser=
            ' rhost" gives "=" and then empty.
            If find = "" Then
                If InStr(sSyslog, "user=") > 0 Then
                    find = CercaInMessaggio(sSyslog, "ssh ruser=", "").TrimStart
                    If find <> "" Then
                        find = Strings.Right(find, find.Length - 9)
                        find = GetStringa(find, " ")
                        If find = "=" Then
                            find = ""
                        Else
                            find = GetStringaLeft(find, "=")
                        End If
                    End If
                    If find = "" Then
                        ' The rewrite changes sSyslog itself, so the plain "user=" search skips
                        ' ruser, and the rewritten text is what gets stored. For a pam_unix line
                        ' ending "ruser= rhost=… user=testuser" this yields testuser, and
                        ' "authentication failure" then sets 552.
                        sSyslog = sSyslog.Replace("ssh ruser=", "ssh ruser:")
                        find = CercaInMessaggio(sSyslog, "user=", "").TrimStart
                        find = GetStringa(find, " ")
                        find = GetStringaLeft(find, "=")
                    End If
                    If InStr(sSyslog, "not known") > 0 Then
                        idevento = "552"
                        payload = "Syslog: Fail"
                    End If
                    If InStr(sSyslog, "authentication failure") > 0 Then
                        idevento = "552"
                        payload = "Syslog: Fail"
                    End If
                    If InStr(sSyslog, "granted access") > 0 Then
                        If find <> "" Then
                            find = find.Remove(find.Length - 14, 14)
                        End If
                        idevento = "540"
                        payload = "Syslog: Login"
                    End If
                    If InStr(sSyslog, "accepted password") > 0 Then
                        idevento = "540"
                        payload = "Syslog: Login"
                    End If
                    If InStr(sSyslog, "authentication succeeds") > 0 Then
                        idevento = "540"
                        payload = "Syslog: Login"
                    End If
                End If
            End If

            ' Without a user, only the logged in/out phrases set the event. Management and VPN
            ' users are extracted as in the earlier block, but without a label.
            If find = "" Then
                If InStr(sSyslog, "logged in") > 0 Then
                    idevento = "540"
                    payload = "Syslog: Login"
                End If
                If InStr(sSyslog, "logged out") > 0 Then
                    idevento = "538"
                    payload = "Syslog: Logoff"
                End If
                If InStr(sSyslog, "management user") > 0 Then
                    find = CercaInMessaggio(sSyslog, "management user", "").TrimStart
                    find = Strings.Right(find, Len(find) - 16)
                    find = GetStringa(find, " ")
                End If
                If InStr(sSyslog, "vpn user") > 0 Then
                    find = CercaInMessaggio(sSyslog, "vpn user", "").TrimStart
                    find = Strings.Right(find, Len(find) - 9)
                    find = GetStringa(find, " ")
                End If
            End If

            ' Same as the earlier unix/spb/root block; reached only when that one found no ": user
            ' " text.
            If find = "" Then
                If InStr(sSyslog, "unix/spb/root") > 0 Then
                    find = CercaInMessaggio(sSyslog, ": user ", "")
                    find = find.Replace(": user ", "")
                    find = GetStringa(find, " ")
                    If InStr(sSyslog, "successfully authenticated") > 0 Then
                        idevento = "540"
                        payload = "Syslog: Unix Login"
                    End If
                    If InStr(sSyslog, "failed to authenticate") > 0 Then
                        idevento = "552"
                        payload = "Syslog: Unix Fail"
                    End If
                End If
            End If

            ' Second generic pass. It matches the first, but each keyword also sets the matching
            ' Syslog label, and again the last match wins.
            If find <> "" Then
                If InStr(find, " root") > 0 Then
                    find = "root"
                End If
                find = GetStringaLeft(find, " ")
                If find.Length > 50 Then
                    find = ""
                End If

                If InStr(sSyslog, "fails") > 0 Then
                    idevento = "552"
                    payload = "Syslog: Fail"
                End If

                If InStr(sSyslog, "failed") > 0 Then
                    idevento = "552"
                    payload = "Syslog: Fail"
                End If

                If InStr(sSyslog, "closed") > 0 Then
                    idevento = "538"
                    payload = "Syslog: Logoff"
                End If

                If InStr(sSyslog, "successful") > 0 Then
                    idevento = "540"
                    payload = "Syslog: Login"
                End If

                If InStr(sSyslog, "opened") > 0 Then
                    idevento = "540"
                    payload = "Syslog: Login"
                End If
            End If

            ' Catch-all: whenever "user" appears, find becomes the tail from it and then that
            ' tail's last word. The user searches below therefore run only when "user" is absent,
            ' the last word exceeds 50 characters, or the line ends in a space (GetStringaLeft
            ' returns empty for a trailing delimiter). Quoted form: "user 'bob' ok" gives "'bob'
            ' ok"; removing 3 characters gives "'bob'", and stripping quotes gives bob.
            If find = "" Then
                find = CercaInMessaggio(sSyslog, "user", "")
                If InStr(find, " '") > 0 Then
                    find = CercaInMessaggio(sSyslog, " '", "").TrimStart
                    If InStr(find, "ok") > 0 Then
                        find = find.Remove(find.Length - 3, 3)
                        idevento = "540"
                        payload = "Syslog: Login"
                    End If
                    If InStr(find, "granted access") > 0 Then
                        find = find.Remove(find.Length - 14, 14)
                        idevento = "540"
                        payload = "Syslog: Login"
                    End If
                    find = find.Replace("'", "").Trim
                End If

                find = GetStringaLeft(find, " ")
                If find.Length > 50 Then
                    find = ""
                End If

                If InStr(sSyslog, "fails") > 0 Then
                    idevento = "552"
                    payload = "Syslog: Fail"
                End If

                If InStr(sSyslog, "closed") > 0 Then
                    payload = "Syslog: Logoff"
                    idevento = "538"
                End If

                If InStr(sSyslog, "successful") > 0 Then
                    idevento = "540"
                    payload = "Syslog: Login"
                End If

                If InStr(sSyslog, "opened") > 0 Then
                    idevento = "540"
                    payload = "Syslog: Login"
                End If

            End If

            ' Same fallback, except that a "user [name]" form is read between the brackets instead
            ' of taking the last word.
            If find = "" Then
                find = CercaInMessaggio(sSyslog, "user", "")
                '
                If InStr(find, " '") > 0 Then
                    find = CercaInMessaggio(sSyslog, " '", "").TrimStart
                    If InStr(find, "ok") > 0 Then
                        find = find.Remove(find.Length - 3, 3)
                        idevento = "540"
                        payload = "Syslog: Login"
                    End If
                    If InStr(find, "granted access") > 0 Then
                        find = find.Remove(find.Length - 14, 14)
                        idevento = "540"
                        payload = "Syslog: Login"
                    End If
                    find = find.Replace("'", "").Trim
                End If

                If InStr(find, "user [") > 0 Then
                    find = find.Replace("user [", "")
                    find = GetStringa(find, "]")
                Else
                    find = GetStringaLeft(find, " ")
                End If


                If find.Length > 50 Then
                    find = ""
                End If

                If InStr(sSyslog, "fails") > 0 Then
                    idevento = "552"
                    payload = "Syslog: Fail"
                End If

                If InStr(sSyslog, "closed") > 0 Then
                    idevento = "538"
                    payload = "Syslog: Logoff"
                End If

                If InStr(sSyslog, "successful") > 0 Then
                    idevento = "540"
                    payload = "Syslog: Login"
                End If

                If InStr(sSyslog, "successfully") > 0 Then
                    idevento = "540"
                    payload = "Syslog: Login"
                End If

                If InStr(sSyslog, "opened") > 0 Then
                    idevento = "540"
                    payload = "Syslog: Login"
                End If

            End If

            ' "uid=bob,ou=people" gives "uid=bob"; dropping the 4 characters of "uid=" gives bob.
            If find = "" Then
                If InStr(sSyslog, "network change-password") > 0 Then
                    find = CercaInMessaggio(sSyslog, "uid=", "uid=")
                    find = GetStringa(find, ",")
                    find = Strings.Right(find, Len(find) - 4)
                    payload = "network change-password"
                End If
            End If

            If find = "" Then
                ' "user bob logged in via web" gives "bob logged in via web" and then bob.
                If InStr(sSyslog, "logged in via web") > 0 Then
                    find = CercaInMessaggio(sSyslog, "user ", "user ")
                    find = Strings.Right(find, Len(find) - 5)
                    find = GetStringa(find, " ")
                End If
            End If

            ' Plain key fallbacks: the value of the first user= token, then the first usr= token.
            ' "user=bob act=x" gives bob.
            If find = "" Then
                find = CercaInMessaggio(sSyslog, "user=", "user=")
                find = GetStringa(find, " ")
                find = GetStringaLeft(find, "=")
            End If

            If find = "" Then
                find = CercaInMessaggio(sSyslog, "usr=", "usr=")
                find = GetStringa(find, " ")
                find = GetStringaLeft(find, "=")
            End If

            ' Skipped for retrieveuser: lines. Otherwise the user is the text after "user:" up to
            ' '(' and then up to a space, so "user:bob(local)" gives bob; a space right after the
            ' colon gives empty.
            If find = "" Then
                If InStr(sSyslog, "retrieveuser:") = 0 Then
                    find = CercaInMessaggio(sSyslog, "user:", "user:")
                    find = find.Replace("user:", "")
                    find = GetStringa(find, "(")
                    find = GetStringa(find, " ")
                End If
            End If

            ' The "users:" value up to the comma, after its last colon; any leading space is
            ' removed by the Trim applied when the record is written.
            If find = "" Then
                find = CercaInMessaggio(sSyslog, "users:", "users:")
                find = find.Replace("users", "")
                find = GetStringa(find, ",")
                find = GetStringaLeft(find, ":")
            End If

            ' Windows security events forwarded as text: the user follows "nome account:". The
            ' number after "security-auditing:", up to its colon, replaces idevento, so
            ' "security-auditing: 1234: …" gives 1234.
            If find = "" Then
                find = CercaInMessaggio(sSyslog, "nome account:", "nome account:")
                find = find.Replace("nome account: ", "")
                find = GetStringa(find, " ")

                Dim idAuditing As String = CercaInMessaggio(sSyslog, "security-auditing:", "security-auditing:")
                idAuditing = idAuditing.Replace("security-auditing: ", "")
                idAuditing = GetStringa(idAuditing, ":")
                If idAuditing <> "" Then
                    idevento = idAuditing
                End If

            End If

            ' "got user:" lines: the last colon-separated part and 3 more characters are cut from
            ' the end, and the user is what follows the remaining last colon.
            If find = "" Then
                find = CercaInMessaggio(sSyslog, "user: ", "")
                If InStr(sSyslog, "got user:") > 0 Then
                    Dim ultimaParte As String = GetStringaLeft(find, ":")
                    find = Strings.Left(find, Len(find) - Len(ultimaParte) - 3)
                    find = GetStringaLeft(find, ":").Trim
                    idevento = "540"
                    payload = "Syslog: Login"
                End If
            End If

            'Cerca UTENTE in Amministratori
            Dim isAdmin As Byte = 0
            ' The admin lookup runs once, on the user found so far. Users found by later blocks
            ' are not looked up, though a few later phrases force isAdmin to 1.
            Dim nomeAdmin As String = String.Empty
            nomeAdmin = GetStringa(nomeAdmin, " ")
            If find <> "" Then
                nomeAdmin = CercaAdminDS(find)
                If nomeAdmin <> "" Then
                    isAdmin = 1
                End If
            End If

            ' IsLogin is raised only for a user found up to this point. A block further down that
            ' fills find must set IsLogin itself for its record to be written, unless IsLogin is
            ' already 1.
            If find <> "" Then
                IsLogin = 1
            End If

            ' Used only when no block chose a label: the cat= value, else the proto= value, else
            ' "SysLog". "cat=auth src=x" gives auth.
            If payload = "" Then
                payload = CercaInMessaggio(sSyslog, "cat=", "cat=")
                payload = GetStringa(payload, " ")
                payload = GetStringaLeft(payload, "=")
                If payload = "" Then
                    payload = CercaInMessaggio(sSyslog, "proto=", "proto=")
                    payload = GetStringa(payload, " ")
                    payload = GetStringaLeft(payload, "=")
                End If
                If payload = "" Then
                    payload = "SysLog"
                End If
            End If
            ' Address search restarts here: this assignment replaces whatever the blocks above
            ' stored in xIp, and only blocks further down can set it again. The first choice is
            ' the src= value, so "src=h1 dst=x" gives h1.
            xIp = CercaInMessaggio(sSyslog, "src=", "src=")

            xIp = GetStringa(xIp, " ")
            xIp = GetStringaLeft(xIp, "=")

            ' The single-character key ":" returns what follows the last colon in the text from
            ' "from ip:".
            If xIp = "" Then
                xIp = CercaInMessaggio(sSyslog, "from ip:", ":")
            End If

            ' Bracketed form: "from host [h1] port" gives "from host [h1", then the last word
            ' "[h1", then h1. Plain form: "from " is dropped and the next word kept, so "from h1
            ' port 22" gives h1.
            If xIp = "" Then
                xIp = CercaInMessaggio(sSyslog, "from ", "")
                If xIp <> "" Then
                    If InStr(xIp, "[") > 0 Then
                        xIp = GetStringa(xIp, "]")
                        xIp = xIp.TrimEnd
                        xIp = GetStringaLeft(xIp, " ")
                        xIp = xIp.Replace("[", "").Replace("]", "")
                    Else
                        xIp = Strings.Right(xIp, Len(xIp) - 5)
                        xIp = GetStringa(xIp, " ")
                    End If

                End If
            End If

            ' Reached when "from " is absent but "from" is present: the text to the line end,
            ' minus any "from ", up to the first space.
            If xIp = "" Then
                xIp = CercaInMessaggio(sSyslog, "from", "from")
                xIp = xIp.Replace("from ", "")
                If InStr(xIp, "[") > 0 Then
                    xIp = GetStringa(xIp, " ")
                    xIp = xIp.Replace("[", "").Replace("]", "")
                Else
                    xIp = GetStringa(xIp, " ")
                End If

            End If

            ' The text after the last colon of the "user:" segment, between '(' and ')'.
            ' "user:x(h1)" gives "x(h1" and then h1.
            If xIp = "" Then
                xIp = CercaInMessaggio(sSyslog, "user:", ":")
                xIp = GetStringa(xIp, ")")
                xIp = GetStringaLeft(xIp, "(")
            End If

            ' The part before the first '-' of the line, after its last colon. Long results are
            ' then rejected by the 20-character limit below.
            If xIp = "" Then
                xIp = GetStringa(sSyslog.Trim, "-")
                xIp = GetStringaLeft(xIp, ":")
            End If

            If xIp = "" Then
                xIp = CercaInMessaggio(sSyslog, "ip:", ":")
            End If

            ' The datagram sender is the final fallback. It also replaces any candidate longer
            ' than 20 characters, so xIp is non-empty at this point.
            If xIp = "" Then
                xIp = sFromIp
            End If

            If xIp.Length > 20 Then
                xIp = sFromIp
            End If

            ' Same VMware extraction as the earlier block, keyed on "vpxd". It runs after the
            ' address reset, so the xIp it sets survives.
            If find = "" Then
                If InStr(sSyslog, "vpxd") > 0 Then
                    If InStr(sSyslog, "vim.event.userloginsessionevent") > 0 Then
                        find = CercaInMessaggio(sSyslog, "user ", "user ").Trim
                        find = GetStringa(find, "@").Trim
                        find = Strings.Right(find, Len(find) - 5)
                        idevento = "540"
                        payload = "Vmware: Login"
                        IsLogin = 1
                        xIp = GetStringaLeft(sSyslog, "@")
                        xIp = GetStringa(xIp, " ").Trim

                    ElseIf InStr(sSyslog, "vim.event.userlogoutsessionevent") > 0 Then
                        find = CercaInMessaggio(sSyslog, "user ", "user ").Trim
                        find = GetStringa(find, "@").Trim
                        find = Strings.Right(find, Len(find) - 5)
                        idevento = "538"
                        payload = "Vmware: Logout"
                        IsLogin = 1
                        xIp = GetStringaLeft(sSyslog, "@")
                        xIp = GetStringa(xIp, " ").Trim

                    ElseIf InStr(sSyslog, "vim.event.generaluserevent") > 0 Then
                        find = CercaInMessaggio(sSyslog, "user]", "user]").Trim
                        find = Strings.Right(find, Len(find) - 5)
                        find = GetStringa(find, "]").Trim
                        find = GetStringaLeft(find, "[").Trim
                        idevento = "538"
                        payload = "Vmware: Logout"
                        IsLogin = 1
                        xIp = GetStringaLeft(sSyslog, ":")
                    Else
                        IsLogin = 0
                    End If
                End If
            End If

            ' Repeat of the systemd-logind block, reached only when find is still empty; it sets
            ' IsLogin itself.
            If find = "" Then
                If InStr(sSyslog, "systemd-logind") > 0 Then
                    If InStr(sSyslog, "new session") > 0 Then
                        find = CercaInMessaggio(sSyslog, "user ", "user ").Trim
                        find = Strings.Right(find, Len(find) - 5)
                        find = GetStringa(find, " ").Trim
                        find = GetStringaLeft(find, " ").Trim
                        If find = "root." Then
                            find = "root"
                        End If
                        idevento = "540"
                        payload = "Hyper-V: Login"
                        IsLogin = 1
                    ElseIf InStr(sSyslog, "new seat") > 0 Then
                        find = CercaInMessaggio(sSyslog, "seat ", "seat ").Trim
                        find = Strings.Right(find, Len(find) - 5)

                        find = GetStringa(find, " ").Trim
                        find = GetStringaLeft(find, " ").Trim
                        find = find.Replace(".", "")

                        idevento = "540"
                        payload = "Hyper-V: Login"
                        IsLogin = 1
                    ElseIf InStr(sSyslog, "removed session") > 0 Then
                        find = CercaInMessaggio(sSyslog, "removed ", "removed ").Trim
                        find = Strings.Right(find, Len(find) - 8)
                        find = GetStringa(find, " ").Trim
                        find = GetStringaLeft(find, " ").Trim
                        find = find.Replace(".", "")
                        idevento = "538"
                        payload = "Hyper-V: Logout"
                        IsLogin = 1
                    End If
                End If
            End If

            ' Unguarded: any oracle audit line re-extracts user and address here, even when find
            ' is already set, using the same 17- and 21-character offsets as before.
            If InStr(sSyslog, "oracle audit") > 0 Then
                find = CercaInMessaggio(sSyslog, "client user:", "")
                If find <> "" Then
                    find = Strings.Right(find, find.Length - 17)
                    find = GetStringa(find, "'")
                End If
                xIp = CercaInMessaggio(sSyslog, "client terminal:", "")
                If xIp <> "" Then
                    xIp = Strings.Right(xIp, xIp.Length - 21)
                    xIp = GetStringa(xIp, "'")
                End If
                If InStr(sSyslog, "connect") > 0 Then
                    idevento = "540"
                    payload = "Syslog: Login"
                End If
            End If

            ' AS400 job lines: find keeps the text from "utente:" up to the first '2', minus 14
            ' trailing characters, after its last colon. TipoJ is the 9th character of the
            ' space-free text from "tipojob:" (the first character after that 8-character key),
            ' and StatoJ is the 10th from "statojob:". Only "i" together with "s" keeps the user.
            ' The label and 540 are set either way.
            If find = "" And InStr(sSyslog, "tipo job:") > 0 Then
                find = CercaInMessaggio(sSyslog, "utente:", "utente:")
                find = GetStringa(find, "2")
                If find <> "" Then
                    find = find.Remove(find.Length - 14, 14)
                    find = GetStringaLeft(find, ":").Trim
                End If
                TipoJ = CercaInMessaggio(sSyslog.Replace(" ", ""), "tipojob:", "tipojob:")
                TipoJ = Strings.Left(TipoJ, 9)
                TipoJ = Strings.Right(TipoJ, 1)
                StatoJ = CercaInMessaggio(sSyslog.Replace(" ", ""), "statojob:", "statojob:")
                StatoJ = Strings.Left(StatoJ, 10)
                StatoJ = Strings.Right(StatoJ, 1)
                If TipoJ = "i" And StatoJ = "s" Then
                    find = find
                Else
                    find = ""
                End If
                xIp = CercaInMessaggio(sSyslog.Replace(" ", ""), "device:", "device:")
                If xIp <> "" Then
                    ' Drops the 7 characters of "device:", runs to the next colon and removes the
                    ' last 2 characters.
                    xIp = Strings.Right(xIp, xIp.Length - 7)
                    xIp = GetStringa(xIp, ":")
                    xIp = Strings.Left(xIp, xIp.Length - 2)
                End If
                idevento = "540"
                payload = "AS400: Login"

            End If
            ' AS400 log-in lines: TipoJ is the last word within the first 9 characters from
            ' "oper:", and only "js" keeps the user. Neither this block nor the one above sets
            ' IsLogin.
            If find = "" And ((InStr(sSyslog, "lavoro:") > 0 And InStr(sSyslog, "log in") > 0)) Then
                find = CercaInMessaggio(sSyslog, "utente:", "utente:")
                find = GetStringa(find, " ")
                find = GetStringaLeft(find, ":")

                TipoJ = CercaInMessaggio(sSyslog, "oper:", "oper:")
                TipoJ = Strings.Left(TipoJ, 9)
                TipoJ = GetStringaLeft(TipoJ, " ")
                If TipoJ = "js" Then
                    find = find
                Else
                    find = ""
                End If

                xIp = CercaInMessaggio(sSyslog.Replace(" ", ""), "ip:", "ip:")
                xIp = GetStringaLeft(xIp, ":")

                idevento = "540"
                payload = "AS400: Login"

            End If

            ' IBM lines: each sub-block takes the user from suser=, so "suser=bob act=x" gives
            ' bob. Connection lines get 538 only when "chiuso," appears, and their address follows
            ' "remoto ". Each sub-block is guarded by find, so only the first to yield a user
            ' counts.
            If InStr(sSyslog, "ibm!") > 0 Then

                If find = "" And InStr(sSyslog, "msg=utente") > 0 Then
                    find = CercaInMessaggio(sSyslog, "suser=", "suser=")
                    find = GetStringa(find, " ")
                    find = GetStringaLeft(find, "=")
                    idevento = "540"
                    payload = "AS400: Login"
                    IsLogin = 1
                    xIp = CercaInMessaggio(sSyslog, "client ", "client ")
                    xIp = xIp.Replace("client ", "")
                    xIp = GetStringa(xIp, " ")
                End If

                If find = "" And InStr(sSyslog, "msg=collegamento") > 0 Then
                    find = CercaInMessaggio(sSyslog, "suser=", "suser=")
                    find = GetStringa(find, " ")
                    find = GetStringaLeft(find, "=")
                    If InStr(sSyslog, "chiuso,") > 0 Then
                        idevento = "538"
                        payload = "AS400: Logoff"
                        IsLogin = 1
                    End If
                    xIp = CercaInMessaggio(sSyslog, "remoto ", "remoto ")
                    xIp = xIp.Replace("remoto ", "")
                    xIp = GetStringa(xIp, " ")
                End If

                If find = "" And InStr(sSyslog, "msg=discri") > 0 Then
                    find = CercaInMessaggio(sSyslog, "suser=", "suser=")
                    find = GetStringa(find, " ")
                    find = GetStringaLeft(find, "=")
                    If InStr(sSyslog, "ricezione,") > 0 Then
                        idevento = "540"
                        payload = "AS400: Session"
                        IsLogin = 1
                    End If
                End If


            End If

            'CASO PARTICOLARE DI TAG
            If find = "" Then
                ' Repeats the catch-all "user" extraction for lines that still have no user.
                find = CercaInMessaggio(sSyslog, "user", "")

                If InStr(find, " '") > 0 Then
                    find = CercaInMessaggio(sSyslog, " '", "").TrimStart
                    If InStr(find, "ok") > 0 Then
                        find = find.Remove(find.Length - 3, 3)
                        idevento = "540"
                        payload = "Syslog: Login"
                    End If
                    If InStr(find, "granted access") > 0 Then
                        find = find.Remove(find.Length - 14, 14)
                        idevento = "540"
                        payload = "Syslog: Login"
                    End If
                    find = find.Replace("'", "").Trim
                End If

                find = GetStringaLeft(find, " ")
                If find.Length > 50 Then
                    find = ""
                End If

                If InStr(sSyslog, "fails") > 0 Then
                    idevento = "552"
                    payload = "Syslog: Fail"
                End If

                If InStr(sSyslog, "closed") > 0 Then
                    idevento = "538"
                    payload = "Syslog: Logoff"
                End If

                If InStr(sSyslog, "successful") > 0 Then
                    idevento = "540"
                    payload = "Syslog: Login"
                End If

                If InStr(sSyslog, "opened") > 0 Then
                    idevento = "540"
                    payload = "Syslog: Login"
                End If
            End If

            ' A " root" anywhere in the line makes the user root. The sshd disconnect pair sets
            ' the fixed user "sshd" and 538.
            If find = "" Then

                If InStr(sSyslog, " root") > 0 Then
                    find = "root"
                End If

                If InStr(sSyslog, "successful") > 0 Then
                    idevento = "540"
                    payload = "Syslog: Login"
                End If

                If InStr(sSyslog, "received disconnect") > 0 And InStr(sSyslog, "disconnect called") > 0 Then
                    idevento = "538"
                    find = "sshd"
                    payload = "Syslog: Logoff"
                End If

            End If

            ' Like the earlier bracket-aware fallback, but without the last-word step, so find may
            ' keep several words until the 50-character limit clears it.
            If find = "" Then
                find = CercaInMessaggio(sSyslog, "user", "")
                '
                If InStr(find, " '") > 0 Then
                    find = CercaInMessaggio(sSyslog, " '", "").TrimStart
                    If InStr(find, "ok") > 0 Then
                        find = find.Remove(find.Length - 3, 3)
                        idevento = "540"
                        payload = "Syslog: Login"
                    End If
                    If InStr(find, "granted access") > 0 Then
                        find = find.Remove(find.Length - 14, 14)
                        idevento = "540"
                        payload = "Syslog: Login"
                    End If
                    find = find.Replace("'", "").Trim
                End If

                If InStr(find, "user [") > 0 Then
                    find = find.Replace("user [", "")
                    find = GetStringa(find, "]")
                End If


                If find.Length > 50 Then
                    find = ""
                End If

                If InStr(sSyslog, "fails") > 0 Then
                    idevento = "552"
                    payload = "Syslog: Fail"
                End If

                If InStr(sSyslog, "closed") > 0 Then
                    idevento = "538"
                    payload = "Syslog: Logoff"
                End If

                If InStr(sSyslog, "successful") > 0 Then
                    idevento = "540"
                    payload = "Syslog: Login"
                End If

                If InStr(sSyslog, "successfully") > 0 Then
                    idevento = "540"
                    payload = "Syslog: Login"
                End If

                If InStr(sSyslog, "opened") > 0 Then
                    idevento = "540"
                    payload = "Syslog: Login"
                End If

            End If

            ' Last of the "user" fallbacks: no bracket handling and no last-word step, only the
            ' 50-character limit.
            If find = "" Then
                find = CercaInMessaggio(sSyslog, "user", "")
                '
                If InStr(find, " '") > 0 Then
                    find = CercaInMessaggio(sSyslog, " '", "").TrimStart
                    If InStr(find, "ok") > 0 Then
                        find = find.Remove(find.Length - 3, 3)
                        idevento = "540"
                        payload = "Syslog: Login"
                    End If
                    If InStr(find, "granted access") > 0 Then
                        find = find.Remove(find.Length - 14, 14)
                        idevento = "540"
                        payload = "Syslog: Login"
                    End If
                    find = find.Replace("'", "").Trim
                End If
                If find.Length > 50 Then
                    find = ""
                End If

                If InStr(sSyslog, "fails") > 0 Then
                    idevento = "552"
                    payload = "Syslog: Fail"
                End If

                If InStr(sSyslog, "closed") > 0 Then
                    idevento = "538"
                    payload = "Syslog: Logoff"
                End If

                If InStr(sSyslog, "successful") > 0 Then
                    idevento = "540"
                    payload = "Syslog: Login"
                End If

                If InStr(sSyslog, "opened") > 0 Then
                    idevento = "540"
                    payload = "Syslog: Login"
                End If

            End If
            ' Repeat of the root and sshd-disconnect checks for lines still without a user.
            If find = "" Then


                'Note
                'root@pam
                'Fa un casino con immagini di proxmox
                If InStr(sSyslog, " root") > 0 Then
                    find = "root"
                End If

                If InStr(sSyslog, "successful") > 0 Then
                    idevento = "540"
                    payload = "Syslog: Login"
                End If

                If InStr(sSyslog, "received disconnect") > 0 And InStr(sSyslog, "disconnect called") > 0 Then
                    idevento = "538"
                    find = "sshd"
                    payload = "Syslog: Logoff"
                End If

            End If

            ' iLO lines: the user is the text from "login:" or "logout:" up to the first '-',
            ' after its last colon. Logout is tested second and wins. The address is the part
            ' before the first '(', after its last '-'.
            If find = "" Then
                If InStr(sSyslog, " ilo 5:") > 0 Then
                    If InStr(sSyslog, "login") > 0 Then
                        find = CercaInMessaggio(sSyslog, "login:", "login:").Trim
                        find = GetStringa(find, "-")
                        find = GetStringaLeft(find, ":").TrimEnd
                        idevento = "540"
                        payload = "ILO: Login"
                        IsLogin = 1
                    End If
                    If InStr(sSyslog, "logout") > 0 Then
                        find = CercaInMessaggio(sSyslog, "logout:", "logout:").Trim
                        find = GetStringa(find, "-")
                        find = GetStringaLeft(find, ":").TrimEnd
                        idevento = "538"
                        payload = "ILO: Logoff"
                        IsLogin = 1
                    End If
                    xIp = GetStringa(sSyslog, "(")
                    xIp = GetStringaLeft(xIp, "-").Trim
                End If
            End If

            ' Right(len-7) drops ": user " from the text that starts at ": user", so ": user bob
            ' successfully authenticated" gives bob.
            If find = "" Then
                If InStr(sSyslog, "successfully authenticated") > 0 Then
                    idevento = "540"
                    find = CercaInMessaggio(sSyslog, ": user", ": user").Trim
                    find = Strings.Right(find, Len(find) - 7)
                    find = GetStringa(find, " ")
                    find = find.Trim
                    IsLogin = 1
                    payload = "Syslog: Login"
                    xIp = CercaInMessaggio(sSyslog.Replace(" ", ""), "ip:", "ip:")
                    xIp = GetStringaLeft(xIp, ":")
                End If
            End If

            ' Same extraction as the earlier openvpn block, for lines still without a user. This
            ' block and the two below do not set IsLogin.
            If find = "" Then
                If InStr(sSyslog, "openvpn") > 0 Then
                    find = CercaInMessaggio(sSyslog, "user ", "")
                    find = Strings.Right(find, Len(find) - 6)
                    find = GetStringa(find, "'")
                    idevento = "540"
                    payload = "OpenVPN: Login"
                End If
            End If
            If find = "" Then
                If InStr(sSyslog, "winbox") > 0 Then
                    find = CercaInMessaggio(sSyslog, "user ", "")
                    find = Strings.Right(find, Len(find) - 5)
                    find = GetStringa(find, " ")
                    If InStr(sSyslog, "logged in") > 0 Then
                        idevento = "540"
                        payload = "WinBox: LogIn"
                    End If
                    If InStr(sSyslog, "logged out") > 0 Then
                        idevento = "538"
                        payload = "WinBox: Logoff"
                    End If
                End If
            End If

            If find = "" Then
                If InStr(sSyslog, "ovpn") > 0 Then
                    find = CercaInMessaggio(sSyslog, "account ", "")
                    find = Strings.Right(find, Len(find) - 8)
                    find = GetStringa(find, " ")
                    If InStr(sSyslog, "logged in") > 0 Then
                        idevento = "540"
                        payload = "Ovpn: Login"
                    End If
                    If InStr(sSyslog, "logged out") > 0 Then
                        idevento = "538"
                        payload = "Ovpn: Logoff"
                    End If
                End If
            End If

            ' Repeat of the user= handling. Here the ruser rewrite is applied only when "ssh
            ' ruser=" exists, and the event tests run only if find is still empty after that.
            If find = "" Then
                If InStr(sSyslog, "user=") > 0 Then
                    If InStr(sSyslog, "ssh ruser=") > 0 Then
                        find = CercaInMessaggio(sSyslog, "ssh ruser=", "").TrimStart
                        If find <> "" Then
                            find = Strings.Right(find, find.Length - 9)
                            find = GetStringa(find, " ")
                        End If
                        If find = "=" Then
                            find = ""
                        Else
                            find = GetStringaLeft(find, "=")
                        End If
                    End If
                    If find = "" Then
                        If InStr(sSyslog, "ssh ruser=") > 0 Then
                            sSyslog = sSyslog.Replace("ssh ruser=", "ssh ruser:")
                            find = CercaInMessaggio(sSyslog, "user=", "").TrimStart
                            find = GetStringa(find, " ")
                            find = GetStringaLeft(find, "=")
                        End If
                        If InStr(sSyslog, "not known") > 0 Then
                            idevento = "552"
                            payload = "Syslog: Fail"
                        End If
                        If InStr(sSyslog, "authentication failure") > 0 Then
                            idevento = "552"
                            payload = "Syslog: Fail"
                        End If
                        If InStr(sSyslog, "granted access") > 0 Then
                            If find <> "" Then
                                find = find.Remove(find.Length - 14, 14)
                            End If
                            idevento = "540"
                            payload = "Syslog: Login"
                        End If
                        If InStr(sSyslog, "accepted password") > 0 Then
                            idevento = "540"
                            payload = "Syslog: Login"
                        End If
                        If InStr(sSyslog, "authentication succeeds") > 0 Then
                            idevento = "540"
                            payload = "Syslog: Login"
                        End If
                    End If
                End If
            End If

            If find = "" Then
                If InStr(sSyslog, "sms:session") > 0 Then
                    find = CercaInMessaggio(sSyslog, "for user", "").TrimStart
                    find = find.Replace("for user ", "")
                    find = GetStringa(find, " ")
                    ' InStr returns a position that converts to Boolean, so any nonzero position
                    ' counts as True. "session closed" is tested last and wins.
                    If InStr(sSyslog, "session opened") Then
                        idevento = "540"
                        payload = "Syslog: Login"
                    End If
                    If InStr(sSyslog, "session closed") Then
                        idevento = "538"
                        payload = "Syslog: Logoff"
                    End If
                End If
            End If
            If find = "" Then
                If InStr(sSyslog, "gui-audit-system-getsetupcomplete") > 0 Then
                    find = CercaInMessaggio(sSyslog, ";user", "").TrimStart
                    find = find.Replace(";user=", "").Replace("'", "")
                    find = GetStringa(find, ";")
                    If InStr(sSyslog, "success") > 0 Then
                        idevento = "540"
                        payload = "Syslog: Login"
                    End If
                    ' payload becomes the text from "app=" up to the next semicolon with quotes
                    ' removed, replacing the label set just above.
                    payload = CercaInMessaggio(sSyslog, "app=", "")
                    payload = payload.Replace(";app=", "").Replace("'", "")
                    payload = GetStringa(payload, ";")
                End If
            End If

            ' Repeat of the goresume/gosuspend block, this time with Syslog labels.
            If find = "" Then
                If InStr(sSyslog, "goresume-session") > 0 Then
                    If InStr(sSyslog, "successfully resumed") > 0 Then
                        find = GetStringaLeft(sSyslog, " ")
                        xIp = CercaInMessaggio(sSyslog, "client ", "").TrimStart
                        xIp = xIp.Replace("client ", "")
                        xIp = GetStringa(xIp, " ")
                        idevento = "540"
                        payload = "Syslog: Login"
                    End If
                End If
                If InStr(sSyslog, "gosuspend-session") > 0 Then
                    If InStr(sSyslog, "suspended successfully") > 0 Then
                        find = CercaInMessaggio(sSyslog, "with id ", "").TrimStart
                        find = find.Replace("with id ", "")
                        find = GetStringa(find, " ")
                        idevento = "538"
                        payload = "Syslog: Logoff"
                    End If
                End If
            End If


            ' Final keyword pass for any found user. Tests run in this order and each match
            ' overwrites idevento, so a line with "failed" and "session opened" ends as 540.
            ' "fail" also matches "failure". The two phrases that force isAdmin to 1 do so
            ' whatever the admin lookup returned.
            If find <> "" Then
                If InStr(sSyslog, " user login allowed") > 0 Then
                    idevento = "540"
                End If

                If InStr(sSyslog, "logged in") > 0 Then
                    idevento = "540"
                End If

                If InStr(sSyslog, "logged out") > 0 Then
                    idevento = "538"
                End If

                If InStr(sSyslog, "fails") > 0 Then
                    idevento = "552"
                End If

                If InStr(sSyslog, "fail") > 0 Then
                    idevento = "552"
                End If

                If InStr(sSyslog, "failed") > 0 Then
                    idevento = "552"
                End If

                If InStr(sSyslog, "closed") > 0 Then
                    idevento = "538"
                End If

                If InStr(sSyslog, "logout") > 0 Then
                    idevento = "538"
                End If

                If InStr(sSyslog, "successful") > 0 Then
                    idevento = "540"
                End If

                If InStr(sSyslog, "opened") > 0 Then
                    idevento = "540"
                End If

                If InStr(sSyslog, "login ok") > 0 Then
                    idevento = "540"
                End If

                If InStr(sSyslog, "accepted publickey") > 0 Then
                    idevento = "540"
                End If

                If InStr(sSyslog, "accepted password") > 0 Then
                    idevento = "540"
                End If

                If InStr(sSyslog, "session opened") > 0 Then
                    idevento = "540"
                End If


                If InStr(sSyslog, "administrator login allowed") > 0 Then
                    idevento = "540"
                    isAdmin = 1
                End If

                If InStr(sSyslog, "accepted keyboard-interactive") > 0 Then
                    idevento = "540"
                End If

                If InStr(sSyslog, "connection authorized") > 0 Then
                    idevento = "540"
                    isAdmin = 1
                End If

                If InStr(sSyslog, "received disconnect") > 0 And InStr(sSyslog, "disconnect called") > 0 Then
                    idevento = "538"
                    find = "sshd"
                End If

            End If
            'Interrompe 
            payload = Strings.Left(payload, 50)
            ' Label, address, ID and user are each capped at 50 characters before the record is
            ' built; find is cut before its final Trim.
            xIp = Strings.Left(xIp, 50)
            ID = Strings.Left(ID, 50)
            find = Strings.Left(find, 50)

            ' For qlogd lines only the text after the last ']' is kept as the stored message.
            If InStr(sSyslog, "qlogd") > 0 Then
                sSyslog = GetStringaLeft(sSyslog, "]")
            End If

            ' String comparison: any non-empty ID passes, and the replacement applies only when
            ' the sender string equals "0)".
            If ID > "" Then
                If sFromIp = "0)" Then
                    ID = xIp
                End If
            End If

            ' Lines from cron, sshd and su-l PAM sessions are never written, whatever the blocks
            ' above decided.
            If InStr(sSyslog, "cron:session") > 0 Then
                IsLogin = 0
            End If
            If InStr(sSyslog, "sshd:session") > 0 Then
                IsLogin = 0
            End If
            If InStr(sSyslog, "su-l:session") > 0 Then
                IsLogin = 0
            End If


            If IsLogin = 1 And idevento = "4624" Then
                isAdmin = 1
            End If

            '---
            Dim sFromHost As String = ""
            ' A reverse-DNS lookup runs synchronously for every packet. Its host name, or the
            ' sender address when the lookup throws, becomes ID, so the record's host field is one
            ' of those two values.
            Try
                sFromHost = System.Net.Dns.GetHostEntry(sFromIp).HostName
            Catch ex As Exception
                sFromHost = sFromIp
            End Try
            If sFromHost <> "" Then
                ID = sFromHost
            End If

            ' Removes a leftover "ip:" prefix picked up by the keyword-based address searches.
            If InStr(xIp, "ip:") > 0 Then
                xIp = xIp.Replace("ip:", "")
            End If


            ' Written only when the message is non-empty, IsLogin is 1 and "squid" is absent. The
            ' type is always "99", payload serves as both category and name, and the access id is
            ' "0x0".
            If sSyslog > "" And IsLogin = 1 And InStr(sSyslog, "squid") = 0 Then
                ScriviXml(idevento, payload, "99", xIp, ID, find.Trim, DateTime.Now, sSyslog, payload, IsLogin, isAdmin, nomeAdmin, "0x0", FileNameXml)
            End If
        Catch ex As Exception
            ScriviTxt(ex.Message.ToString & " FillLog")
        End Try
    End Sub

    ''' <summary>
    ''' Formats the timestamp and derives month, year, week and day before passing everything to
    ''' VaieCripta. In .NET formatting ':' is the culture's time separator, so the Replace turns a
    ''' '.' separator back into ':'. Week is CInt(DayOfYear/7)+1 with banker's rounding: day 3 gives
    ''' 0.43, so week 1; day 4 gives 0.57, so week 2; day 7 gives 1.0, so week 2. The origin is cut
    ''' to 50 characters.
    ''' </summary>
    Public Sub ScriviXml(id As String, cat As String, tipo As String, orig As String, pc As String, utente As String, d As DateTime, mess As String, nome As String, IsLogin As Byte, IsAdmin As Byte, NomeAdmin As String, idaccesso As String, fname As String)
        Dim xdata As String = Format(d, "yyyy-MM-dd HH:mm:ss").Replace(".", ":")
        Dim mese As Integer = d.Month
        Dim anno As Integer = d.Year
        Dim week As Integer = CInt(d.DayOfYear / 7) + 1
        Dim giorno As Integer = d.Day
        VaieCripta(id, cat, tipo, Strings.Left(orig, 50), pc, utente, xdata, mess, nome, IsLogin, IsAdmin, NomeAdmin, idaccesso, mese, anno, week, giorno, fname)
    End Sub

    'Scrive un elemento LogItem cifrato nel file XML
    Private Sub VaieCripta(xID As String, xCat As String, xTipo As String, xOrigine As String, xPC As String, xUtente As String, xData As String, xMsg As String, xNome As String, xlogin As String, xadmin As String, xnomeadmin As String, xidaccesso As String, xMese As Integer, xAnno As Integer, xWeek As Integer, xGiorno As Integer, filename As String)
        ' Appends one LogItem to the file, first writing the skeleton when the file is absent. The
        ' document is loaded, the item is built in the root's namespace with each value passed
        ' through CryXml.EncryptData, and the whole document is rewritten. Byte flags arrive as
        ' text such as "1", and RT holds the text of a True Boolean. Errors are logged, not
        ' rethrown.
        Try

            If Not File.Exists(filename) Then
                IniziaXml(filename)
            End If

            Dim xmlDoc As New XmlDocument()
            Dim logItem As XmlElement
            Dim el1 As XmlElement

            xmlDoc.Load(filename)
            Dim controllo As Boolean = True


            ' Creating the children in the root's namespace keeps them from carrying their own
            ' xmlns declaration; the skeleton's root declares no default namespace, so this is the
            ' empty namespace.
            Dim nsUri = xmlDoc.DocumentElement.NamespaceURI
            logItem = xmlDoc.CreateElement("LogItem", nsUri)
            el1 = xmlDoc.CreateElement("IDEvent", nsUri)
            Dim el2 As XmlElement = xmlDoc.CreateElement("Category", nsUri)
            Dim el3 As XmlElement = xmlDoc.CreateElement("Type", nsUri)
            Dim el4 As XmlElement = xmlDoc.CreateElement("Source", nsUri)
            Dim el5 As XmlElement = xmlDoc.CreateElement("Host", nsUri)
            Dim el6 As XmlElement = xmlDoc.CreateElement("User", nsUri)
            Dim el7 As XmlElement = xmlDoc.CreateElement("Message", nsUri)
            Dim el8 As XmlElement = xmlDoc.CreateElement("Name", nsUri)
            Dim el10 As XmlElement = xmlDoc.CreateElement("Date", nsUri)
            Dim el11 As XmlElement = xmlDoc.CreateElement("IsLogin", nsUri)
            Dim el12 As XmlElement = xmlDoc.CreateElement("IsAdmin", nsUri)
            Dim el13 As XmlElement = xmlDoc.CreateElement("NomeAdmin", nsUri)
            Dim el14 As XmlElement = xmlDoc.CreateElement("IdAccesso", nsUri)
            Dim el15 As XmlElement = xmlDoc.CreateElement("RT", nsUri)

            el1.InnerText = CryXml.EncryptData(xID)
            el2.InnerText = CryXml.EncryptData(xCat)
            el3.InnerText = CryXml.EncryptData(xTipo)
            el4.InnerText = CryXml.EncryptData(xOrigine)
            el5.InnerText = CryXml.EncryptData(xPC)
            el6.InnerText = CryXml.EncryptData(xUtente)
            el7.InnerText = CryXml.EncryptData(xMsg)
            el8.InnerText = CryXml.EncryptData(xNome)
            el10.InnerText = CryXml.EncryptData(xData)
            el11.InnerText = CryXml.EncryptData(xlogin)
            el12.InnerText = CryXml.EncryptData(xadmin)
            el13.InnerText = CryXml.EncryptData(xnomeadmin)
            el14.InnerText = CryXml.EncryptData(xidaccesso)
            el15.InnerText = CryXml.EncryptData(controllo)

            ' The AppendChild sequence fixes the element order inside each LogItem.
            logItem.AppendChild(el1)
            logItem.AppendChild(el2)
            logItem.AppendChild(el3)
            logItem.AppendChild(el4)
            logItem.AppendChild(el5)
            logItem.AppendChild(el6)
            logItem.AppendChild(el7)
            logItem.AppendChild(el8)
            logItem.AppendChild(el10)
            logItem.AppendChild(el11)
            logItem.AppendChild(el12)
            logItem.AppendChild(el13)
            logItem.AppendChild(el14)
            logItem.AppendChild(el15)

            xmlDoc.DocumentElement.AppendChild(logItem)

            xmlDoc.PreserveWhitespace = True
            ' The XmlTextWriter truncates the file and rewrites the whole document in UTF-16;
            ' Close flushes it.
            Dim writer As New XmlTextWriter(filename, System.Text.Encoding.Unicode)
            xmlDoc.WriteTo(writer)
            writer.Close()

        Catch ex As Exception
            ScriviTxt(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes a minimal document: an XML declaration and an empty table root carrying the xsi and
    ''' xsd prefixes. File.CreateText truncates any existing file and writes UTF-8. VaieCripta calls
    ''' this only when the file does not exist yet.
    ''' </summary>
    Public Shared Sub IniziaXml(filename As String)
        Dim fs As StreamWriter
        fs = File.CreateText(filename) 'newfile instead of csv file
        fs.WriteLine("<?xml version=" & Chr(34) & "1.0" & Chr(34) & "?><table xmlns:xsi=" & Chr(34) & "http://www.w3.org/2001/XMLSchema-instance" & Chr(34) & " xmlns:xsd=" & Chr(34) & "http://www.w3.org/2001/XMLSchema" & Chr(34) & ">")

        fs.WriteLine("</table>")

        fs.Flush()
        fs.Close()

    End Sub

    'Scrive Log
    Private Sub ScriviLog(id As String, cat As String, tipo As String, orig As String, pc As String, utente As String, d As DateTime, mess As String, nome As String, IsLogin As Byte, IsAdmin As Byte, NomeAdmin As String, IdAccesso As String)
        ' Inserts a LOGGER row unless one already exists with the same event id, category, type,
        ' PC, timestamp and account. Nothing happens for an empty message or an empty UtenteBlog.
        ' OleDb binds the ? markers by position, so each parameter array must follow its
        ' statement's column order. Errors are logged with " ScriviLog".
        Try
            If IfNull(mess) <> "" And UtenteBlog <> "" Then
                Dim st As String = "select ID_EVENTO from LOGGER where ID_EVENTO = ? and CATEGORIA = ?  and TIPO = ? and PC = ? and DATAORA = ? and WUTENTE = ?"
                Using dataReader As IDataReader = DBDA.EseguiReader(st,
{DBDA.OttieniParametro("ID_EVENTO", id),
DBDA.OttieniParametro("CATEGORIA", cat),
DBDA.OttieniParametro("TIPO", tipo),
DBDA.OttieniParametro("PC", pc),
DBDA.OttieniParametro("DATAORA", d),
DBDA.OttieniParametro("WUTENTE", UtenteBlog)})
                    If Not dataReader.Read Then

                        st = "INSERT INTO LOGGER (ID_EVENTO, CATEGORIA, PC, UTENTE, DATAORA, MESSAGGIO, NOME, ISLOGIN, ISADMIN, NOME_ADMIN, WUTENTE, IDACCESSO) VALUES (?,?,?,?,?,?,?,?,?,?,?, ?)"
                        DBDA.EseguiNonQuery(st, {DBDA.OttieniParametro("ID_EVENTO", id),
DBDA.OttieniParametro("CATEGORIA", cat),
DBDA.OttieniParametro("PC", pc),
DBDA.OttieniParametro("UTENTE", utente),
DBDA.OttieniParametro("DATAORA", d),
DBDA.OttieniParametro("MESSAGGIO", mess),
DBDA.OttieniParametro("NOME", nome),
DBDA.OttieniParametro("ISLOGIN", IsLogin),
DBDA.OttieniParametro("ISADMIN", IsAdmin),
DBDA.OttieniParametro("NOME_ADMIN", NomeAdmin),
DBDA.OttieniParametro("WUTENTE", UtenteBlog),
DBDA.OttieniParametro("IDACCESSO", IdAccesso)})


                    End If
                    dataReader.Close()
                End Using
            End If
        Catch ex As Exception
            ScriviTxt(ex.Message.ToString & " ScriviLog")
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Appends "local time - text" as one line to RegSysLog.log in the startup folder, under the
    ''' shared lock. The timestamp uses the current culture's default date format.
    ''' </summary>
    Private Sub ScriviTxt(Testo As String)
        SyncLock (lock)
            Dim strFilePath As String
            Dim fs As StreamWriter
            strFilePath = Application.StartupPath & "\RegSysLog.log"
            If Not File.Exists(strFilePath) Then
                fs = File.CreateText(strFilePath) 'newfile instead of csv file
                fs.Close()
                fs.Dispose()
            End If
            Dim Testo1 As String = Date.Now.ToString & " - " & Testo
            File.AppendAllLines(strFilePath, {Testo1})
        End SyncLock
    End Sub

    ''' <summary>
    ''' Same format, written to RegSysList.log; called only for raw packets while IsDebug is set.
    ''' </summary>
    Private Sub ScriviDebug(Testo As String)
        SyncLock (lock)
            Dim strFilePath As String
            Dim fs As StreamWriter
            strFilePath = Application.StartupPath & "\RegSysList.log"
            If Not File.Exists(strFilePath) Then
                fs = File.CreateText(strFilePath) 'newfile instead of csv file
                fs.Close()
                fs.Dispose()
            End If
            Dim Testo1 As String = Date.Now.ToString & " - " & Testo
            File.AppendAllLines(strFilePath, {Testo1})
        End SyncLock
    End Sub

#Region " Cerca UTENTE in Amministratori "

    ''' <summary>
    ''' Lower-cases the user and keeps only the part after the last backslash, so "dom\Bob" becomes
    ''' bob. Single quotes are doubled for the DataTable.Select filter. With several matches the
    ''' last row's NOMINATIVO is returned; no match, or an exception such as an unloaded table,
    ''' yields "".
    ''' </summary>
    Private Function CercaAdminDS(usr As String) As String
        Dim out As String = String.Empty
        Dim ut As String = GetStringaLeft(LCase(usr), "\")

        Try
            Dim rows As DataRow()
            Dim xFI As String = "UTENTE = '" + ut.Replace("'", "''") + "'"
            rows = dtAmministratori.Select(xFI)

            Dim i As Integer
            For i = 0 To rows.GetUpperBound(0)
                out = rows(i).Item("NOMINATIVO").ToString
            Next

        Catch ex As Exception
            ScriviTxt(ex.Message.ToString + " CercaAdminDS")
        End Try
        Return out
    End Function

    ''' <summary>
    ''' Database variant of the admin lookup, restricted to the configured account; the last row
    ''' read wins. On an exception it logs and falls out of the function, which then returns
    ''' Nothing.
    ''' </summary>
    Private Function CercaAdmin(usr As String) As String
        Try
            Dim customerData As String = String.Empty
            Dim ut As String = GetStringaLeft(LCase(usr), "\").Replace("""", "")
            Dim st As String = "select NOMINATIVO from AMMINISTRATORI where UTENTE = ? and WUTENTE = ?"
            Using dataReader As IDataReader = DBDA.EseguiReader(st, {DBDA.OttieniParametro("UTENTE", usr), DBDA.OttieniParametro("WUTENTE", UtenteBlog)})
                While dataReader.Read()
                    customerData = dataReader(0).ToString()
                End While
                dataReader.Close()
            End Using
            Return customerData
        Catch ex As Exception
            ScriviTxt(ex.Message.ToString + " CercaAdmin")
        End Try
    End Function

#End Region

#Region " Stringa Connessione "

    ''' <summary>
    ''' Every read builds a new OleDbDataAccess from a freshly formatted connection string, which
    ''' decrypts the connection settings again.
    ''' </summary>
    Private ReadOnly Property DBDA As OleDbDataAccess
        Get
            Return New OleDbDataAccess(StringaConnessione)
        End Get
    End Property

    Private ReadOnly Property StringaConnessione As String
        Get
            Return String.Format(sconnPrefEN, Catalogo, DataSource, UsernameDB, PasswordDB)
        End Get
    End Property

#End Region

#Region " Configurazione "

    ''' <summary>
    ''' Decryption runs before IfNull, so a default applies only when the decrypted result is empty
    ''' or Nothing. An empty account makes blog_Load skip listening and ScriviLog do nothing.
    ''' </summary>
    Private ReadOnly Property UtenteBlog As String
        Get
            Return IfNull(Cry.DecryptData(CR.LeggiValoreConfig("UtenteBlog")), "")
        End Get
    End Property

    ''' <summary>
    ''' Same decrypt-then-default pattern as UtenteBlog; the value fills {0} of the connection
    ''' template.
    ''' </summary>
    Private ReadOnly Property Catalogo As String
        Get
            Return IfNull(Cry.DecryptData(CR.LeggiValoreConfig("Catalogo")), "dbLogger")
        End Get
    End Property

    Private ReadOnly Property DataSource As String
        Get
            Return IfNull(Cry.DecryptData(CR.LeggiValoreConfig("DataSource")), "dbserver.example")
        End Get
    End Property

    Private ReadOnly Property UsernameDB As String
        Get
            Return IfNull(Cry.DecryptData(CR.LeggiValoreConfig("UsernameDB")), "AdminLog")
        End Get
    End Property

    Private ReadOnly Property PasswordDB As String
        Get
            Return IfNull(Cry.DecryptData(CR.LeggiValoreConfig("PasswordDB")), "<db-password>")
        End Get
    End Property

    ''' <summary>
    ''' Defaults to 514, the standard syslog UDP port, when the decrypted setting is empty. The
    ''' String result is converted to Integer when passed to ListenForSyslogs.
    ''' </summary>
    Private ReadOnly Property PortaSys As String
        Get
            Return IfNull(Cry.DecryptData(CR.LeggiValoreConfig("PortaSys")), "514")
        End Get
    End Property

    ''' <summary>
    ''' Unlike the connection settings above, this setting and the ones after it are read as plain
    ''' text without decryption.
    ''' </summary>
    Private ReadOnly Property CodiceAttivazione As String
        Get
            Return IfNull(CR.LeggiValoreConfig("CodiceAttivazione"))
        End Get
    End Property

    ''' <summary>
    ''' IfNull returns text, so the default 1 or the stored text is converted to Integer on return.
    ''' </summary>
    Private ReadOnly Property TempoCiclo As Integer
        Get
            Return IfNull(CR.LeggiValoreConfig("TempoCiclo"), 1)
        End Get
    End Property

    ''' <summary>
    ''' The stored text must convert to Boolean, such as "True" or "False"; an empty value gives
    ''' False, which stops blog_Load before listening.
    ''' </summary>
    Private ReadOnly Property WizFinito As Boolean
        Get
            Return IfNull(CR.LeggiValoreConfig("WizFinito"), False)
        End Get
    End Property

    Private ReadOnly Property AzzeraLog As Boolean
        Get
            Return IfNull(CR.LeggiValoreConfig("AzzeraLog"), True)
        End Get
    End Property

    ''' <summary>
    ''' Decides whether VediSyslog queries the database at all; with False, listening never starts.
    ''' </summary>
    Private ReadOnly Property ServerSysLog As Boolean
        Get
            Return IfNull(CR.LeggiValoreConfig("ServerSysLog"), False)
        End Get
    End Property

#End Region

#Region " Gestione Stringhe "

    ''' <summary>
    ''' Returns the characters before the first occurrence of FinoA, or the whole text when it is
    ''' absent. Each step compares a single character, so a longer FinoA never matches. If the first
    ''' character is FinoA the result is empty: GetStringa("bob from x", " ") gives "bob", while
    ''' GetStringa(" bob", " ") gives "". Empty input or an empty delimiter gives "".
    ''' </summary>
    Private Function GetStringa(testo As String, FinoA As String) As String
        'testo va in input, stringa di input
        'FinoA va in input, carattere fino a dove restituire il valore della stringa
        If String.Equals(testo, "") Then
            Return ""
        End If
        If String.Equals(FinoA, "") Then
            Return ""
        End If

        Dim StrOut As String = ""
        Dim i As Integer = 1
        Dim j As Integer = Len(testo)

        Dim CharTmp As String = Mid(testo, i, 1)

        ' The condition tests the character read on the previous pass, so the loop stops right
        ' after meeting the delimiter, which is never appended.
        While i <= j And Not String.Equals(CharTmp, FinoA)
            CharTmp = Mid(testo, i, 1)
            If Not String.Equals(CharTmp, FinoA) Then
                StrOut = StrOut + CharTmp
            End If
            i = i + 1
        End While
        Return StrOut
    End Function

    ''' <summary>
    ''' Mirror of GetStringa from the right: it returns the characters after the last FinoA, or the
    ''' whole text when it is absent, and a trailing FinoA gives "". GetStringaLeft("user=bob", "=")
    ''' gives "bob"; GetStringaLeft("bob ", " ") gives "".
    ''' </summary>
    Private Function GetStringaLeft(testo As String, FinoA As String) As String
        'testo va in input, stringa di input
        'FinoA va in input, carattere fino a dove restituire il valore della stringa
        If String.Equals(testo, "") Then
            Return ""
        End If
        If String.Equals(FinoA, "") Then
            Return ""
        End If

        Dim StrOut As String = ""
        Dim i As Integer = 1
        Dim j As Integer = Len(testo)

        Dim CharTmp As String = Mid(testo, j, 1)

        While j >= i And Not String.Equals(CharTmp, FinoA)

            CharTmp = Mid(testo, j, 1)
            If Not String.Equals(CharTmp, FinoA) Then
                StrOut = CharTmp + StrOut
            End If
            j = j - 1
        End While

        Return StrOut
    End Function

    ''' <summary>
    ''' Finds voce in the lower-cased message, so voce must be lower case, and takes the text from
    ''' its first occurrence; an absent voce gives "". The part up to the first CR is then cut after
    ''' the last chiave character. An empty chiave, or a cut that leaves nothing, returns the whole
    ''' tail, CR included. A multi-character chiave never matches, so the text up to the first CR
    ''' comes back. ("x from ip: h1", "from ip:", ":") gives " h1".
    ''' </summary>
    Private Function CercaInMessaggio(messaggio As String, voce As String, chiave As String) As String
        Dim out As String = String.Empty
        Dim isIn As Boolean = messaggio.ToLower.Contains(voce)
        If isIn Then
            Dim i1 As Integer = messaggio.ToLower.IndexOf(voce)
            Dim s1 As String = messaggio.ToLower.Substring(i1)
            Dim s2 As String = GetStringa(s1, vbCr)
            out = GetStringaLeft(s2, chiave)
            If out = "" Then
                out = s1
            End If
        End If
        Return out
    End Function

#End Region

#Region " funzione IfNull "

    ''' <summary>
    ''' Treats Nothing, DBNull and any value whose ToString is empty as missing and returns
    ''' valorenull; otherwise it returns the ToString text. The result is always a String, so
    ''' callers returning Boolean, Integer or Date rely on implicit conversion.
    ''' </summary>
    Private Function IfNull(valore As Object, Optional valorenull As String = "") As String
        'valore va in input e vale il valore letto da file config.xml se non c'è allora va in valore null 
        Dim Out As String
        If valore Is Nothing OrElse valore Is DBNull.Value OrElse String.Equals(valore.ToString, String.Empty) Then
            Out = valorenull
        Else
            Out = valore.ToString
        End If
        Return Out
    End Function

#End Region

End Class
