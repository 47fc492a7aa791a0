' Turns the text of event-log messages into a user name, a failure reason, a display label and a
' filter flag, all through shared functions. The public functions scan the message text with the
' same small helpers. CercaInMessaggio finds a key and reads the value after it. It uses
' GetStringa to cut the text at a delimiter from the left and GetStringaLeft to keep what follows
' the last delimiter. Labels are translated through Localizer.Traduzioni.Traduci, using a language
' code read once from config.xml in the application directory. CercaNomeLog and CercaEccezioni run
' long chains of independent checks, so the last check that matches decides the result.
Imports Blog
Imports Blog.Localizer
Public Class TransEvents

  ''' <summary>
  ''' Shared config reader. It is declared before m_LinguaAttiva because shared fields are
  ''' initialized in declaration order, and the LinguaAttiva getter needs CR to exist. With the
  ''' order swapped, CR would still be Nothing, the getter's Catch would run, and the language would
  ''' always be "it".
  ''' </summary>
  Private Shared CR As New ConfigManager(My.Application.Info.DirectoryPath & "\config.xml", True, False)
  ''' <summary>
  ''' Language code passed to every Traduci call in the class. It is read once, when the class is
  ''' first used, so a later change to the Lingua setting does not reach this field while the
  ''' process runs.
  ''' </summary>
  Private Shared m_LinguaAttiva As String = LinguaAttiva


  ''' <summary>
  ''' Finds the first occurrence of voce in the lowercased message and returns the value on that
  ''' line after the last chiave character, or an empty string when voce is absent. voce must
  ''' already be lowercase, because only the message is lowered, and any value found comes out
  ''' lowercase. Example: message "AccountName:Admin1\rDomain:X" with voce "accountname:" and chiave
  ''' ":" gives testo "accountname:admin1\rdomain:x", then parte "accountname:admin1", then result
  ''' "admin1". The keys used in this class contain no spaces, so they only match text written
  ''' without spaces around the key.
  ''' </summary>
  Private Shared Function CercaInMessaggio(ByVal messaggio As String, ByVal voce As String, ByVal chiave As String) As String
    Dim userlog As String = String.Empty
    Dim pos As Integer
    If messaggio.ToLower.Contains(voce) Then
      pos = messaggio.ToLower.IndexOf(voce)
      Dim testo As String = messaggio.ToLower.Substring(pos)
      ' Keeps only the line that holds voce. GetStringa stops at the first carriage return, or
      ' keeps the whole rest of the text when there is none.
      Dim parte As String = GetStringa(testo, vbCr)
      ' GetStringaLeft compares one character at a time, so a chiave longer than one character
      ' never matches and the whole line comes back. CercaStatus relies on this to get the full
      ' status line.
      userlog = GetStringaLeft(parte, chiave)
      ' A key with nothing after it on its line, such as a section header ending in ":", yields
      ' the whole remaining text from voce onward. CercaUserLog uses this to search a second key
      ' only inside that section.
      If userlog = "" Then
        userlog = testo
      End If
    End If

    Return userlog
  End Function

  ''' <summary>
  ''' Turns Nothing, DBNull.Value and empty text into valorenull. Any other value becomes its
  ''' ToString.
  ''' </summary>
  Private Shared Function IfNull(ByVal valore As Object, Optional ByVal valorenull As String = "") As String

    If (valore IsNot Nothing AndAlso valore IsNot DBNull.Value) AndAlso valore.ToString <> String.Empty Then
      Return valore.ToString
    Else
      Return valorenull
    End If

  End Function

  ''' <summary>
  ''' Returns the characters before the first FinoA, reading them 1-based with Mid. Example:
  ''' ("abc.def", ".") gives "abc". With no FinoA present the whole text is returned, and if the
  ''' first character is FinoA the result is empty. FinoA is compared with a single character, so
  ''' only a one-character delimiter can stop the scan.
  ''' </summary>
  Private Shared Function GetStringa(ByVal testo As String, ByVal FinoA As String) As String
    Dim x As Integer
    Dim total As Integer
    Dim lettera As String
    Dim risultato As String

    If testo = "" Then Return ""
    If FinoA = "" Then Return ""

    x = 1
    total = Len(testo)
    risultato = ""
    ' Reading the first character before the loop lets the loop test stop at once when the text
    ' starts with FinoA.
    lettera = Mid(testo, x, 1)

    Do While x <= total And lettera <> FinoA
      lettera = Mid(testo, x, 1)
      If lettera <> FinoA Then
        risultato = risultato & lettera
      End If
      x += 1
    Loop

    Return risultato

  End Function

  ''' <summary>
  ''' Mirror of GetStringa. It walks from the last character backward and returns what follows the
  ''' last FinoA. Example: ("a:b:c", ":") gives "c". With no FinoA the whole text is returned, and
  ''' text ending in FinoA gives an empty string. A multi-character FinoA never equals one
  ''' character, so in that case the whole text is returned.
  ''' </summary>
  Private Shared Function GetStringaLeft(ByVal testo As String, ByVal FinoA As String) As String
    Dim x As Integer
    Dim total As Integer
    Dim lettera As String
    Dim risultato As String

    If testo = "" Then Return ""
    If FinoA = "" Then Return ""

    x = 1
    total = Len(testo)
    risultato = ""
    ' Reading the last character first lets the loop stop at once when the text ends with FinoA.
    lettera = Mid(testo, total, 1)

    Do While total >= x And lettera <> FinoA
      lettera = Mid(testo, total, 1)
      If lettera <> FinoA Then
        ' Prepending keeps the original character order while the scan moves backward.
        risultato = lettera & risultato
      End If
      total -= 1
    Loop

    Return risultato
  End Function

  ''' <summary>
  ''' Reads the Lingua setting. It falls back to "it" when the setting is missing, empty or DBNull,
  ''' or when the read throws.
  ''' </summary>
  Private Shared ReadOnly Property LinguaAttiva As String
    Get
      Try
        Return IfNull(CR.LeggiValoreConfig("Lingua"), "it")
      Catch ex As Exception
        Return "it"
      End Try
    End Get
  End Property

  ''' <summary>
  ''' Returns userlog unchanged when the caller passes a value, except that "N/D" still triggers the
  ''' userid lookup. Otherwise it tries the keys in a fixed order and keeps the first non-empty
  ''' result. In each pair of calls, the first call finds a section header that ends its line, so it
  ''' returns the text from that header onward; the second call then reads the first account key
  ''' inside that section. Example: "...NewLogon:\rAccountName:User1\r..." gives "user1". A missing
  ''' header makes the first call return "", the second call then also returns "", and the next pair
  ''' is tried.
  ''' </summary>
  Public Shared Function CercaUserLog(ByVal userlog As String, ByVal xtype As String) As String
    If userlog = "" Then
      userlog = CercaInMessaggio(xtype, "newlogon:", ":")
      userlog = CercaInMessaggio(userlog, "accountname:", ":")
    End If
    If userlog = "" Then
      userlog = CercaInMessaggio(xtype, "anaccountwasloggedoff", ":")
      userlog = CercaInMessaggio(userlog, "accountname:", ":")
    End If
    If userlog = "" Then
      userlog = CercaInMessaggio(xtype, "userwhosecredentialswereused:", ":")
      userlog = CercaInMessaggio(userlog, "targetusername:", ":")
    End If
    If userlog = "" Then
      userlog = CercaInMessaggio(xtype, "accountwhosecredentialswereused:", ":")
      userlog = CercaInMessaggio(userlog, "accountname:", ":")
    End If
    ' Single keys come after the section pairs. Because a single key matches its first occurrence
    ' anywhere in the text, a name found under a specific section takes priority over it.
    If userlog = "" Then userlog = CercaInMessaggio(xtype, "clientusername:", ":")
    If userlog = "" Then userlog = CercaInMessaggio(xtype, "username:", ":")
    If userlog = "" Then userlog = CercaInMessaggio(xtype, "accountname:", ":")
    If userlog = "" Then
      userlog = CercaInMessaggio(xtype, "nuovoaccesso:", ":")
      userlog = CercaInMessaggio(userlog, "nomeaccount:", ":")
    End If
    If userlog = "" Then
      userlog = CercaInMessaggio(xtype, "accountdicuisonostateutilizzatelecredenziali:", ":")
      userlog = CercaInMessaggio(userlog, "nomeaccount:", ":")
    End If
    If userlog = "" Then userlog = CercaInMessaggio(xtype, "nomeaccount:", ":")
    If userlog = "" Then userlog = CercaInMessaggio(xtype, "nomeutente:", ":")
    ' A found value is always lowercase, so "N/D" here can only be the value the caller passed in.
    If userlog = "" Or userlog = "N/D" Then userlog = CercaInMessaggio(xtype, "userid:", ":")

    ' The prefix is matched in any case. Example: "Login failed for user 'bob'. x" is cut at the
    ' first "." to "Login failed for user 'bob'", loses its last character, and the text after the last
    ' "'" gives "bob". The "login" prefix guarantees at least five characters, so Remove cannot
    ' fail. Without an apostrophe, the cut text minus its last character is returned.
    If userlog = "" And xtype.ToLower.StartsWith("login") Then
      userlog = GetStringa(xtype, ".")
      userlog = userlog.Remove(userlog.Length - 1, 1)
      userlog = GetStringaLeft(userlog, "'")
    End If
    Return userlog
  End Function


  ''' <summary>
  ''' Acts only for IDs "4625" and "529"; any other ID returns an empty string. It reads the sub
  ''' status first, then the status keys, and maps the code to a translated reason. A missing or
  ''' unlisted code also gives an empty string.
  ''' </summary>
  Public Shared Function CercaStatus(ByVal xtype As String, ByVal istanceId As String) As String
    Dim motivo As String = String.Empty
    If istanceId.ToString = "4625" Or istanceId.ToString = "529" Then 'accesso fallito
      Dim Status As String
      ' chiave equals voce here, so GetStringaLeft does not cut and the whole line is kept, for
      ' example "substatus:0xc000006a". The GetStringaLeft call after the lookups then keeps what
      ' follows the last ":", giving "0xc000006a". "substatus:" is tried before "status:" because
      ' "status:" is contained in it and could match inside the sub status line. A sub status key
      ' that is found but has an empty value still counts as found, so the status keys are not
      ' tried.
      Status = CercaInMessaggio(xtype.ToLower, "substatus:", "substatus:")
      If Status = "" Then Status = CercaInMessaggio(xtype.ToLower, "statosecondario:", "statosecondario:")
      If Status = "" Then Status = CercaInMessaggio(xtype.ToLower, "status:", "status:")
      If Status = "" Then Status = CercaInMessaggio(xtype.ToLower, "stato:", "stato:")
      Status = GetStringaLeft(Status, ":")
      ' The cases are lowercase literals, and the lowered text ensures the extracted code is
      ' lowercase too.
      Select Case Status
        Case "0xc0000064"  'nometutenteesistenzaripetuto
          motivo = Localizer.Traduzioni.Traduci("events.0xc0000064", m_LinguaAttiva)
        Case "0xc000006a"  'passwordutentesbagliata
          motivo = Localizer.Traduzioni.Traduci("events.0xc000006a", m_LinguaAttiva)
        Case "0xc000006d"  'passwordutentesbagliata
          motivo = Localizer.Traduzioni.Traduci("events.0xc000006d", m_LinguaAttiva)
        Case "0xc000006e"  'limitazioniprofilodelleacount
          motivo = Localizer.Traduzioni.Traduci("events.0xc000006e", m_LinguaAttiva)
        Case "0xc000006f"  'accessonelleore
          motivo = Localizer.Traduzioni.Traduci("events.0xc000006f", m_LinguaAttiva)
        Case "0xc000015b"  'rifiutatoaccesso
          motivo = Localizer.Traduzioni.Traduci("events.0xc000015b", m_LinguaAttiva)
        Case "0xc000018c"  'attendibilitàfallita
          motivo = Localizer.Traduzioni.Traduci("events.0xc000018c", m_LinguaAttiva)
        Case "0xc0000070"  'restrizioneworkstation
          motivo = Localizer.Traduzioni.Traduci("events.0xc0000070", m_LinguaAttiva)
        Case "0xc0000071" 'passwordincorrenzeopassati
          motivo = Localizer.Traduzioni.Traduci("events.0xc0000071", m_LinguaAttiva)
        Case "0xc0000072" 'accountdisabilitato
          motivo = Localizer.Traduzioni.Traduci("events.0xc0000072", m_LinguaAttiva)
        Case "0xc0000133" 'dominiopartner
          motivo = Localizer.Traduzioni.Traduci("events.0xc0000133", m_LinguaAttiva)
        Case "0xc0000192" 'autenticazioneserveneabilitata
          motivo = Localizer.Traduzioni.Traduci("events.0xc0000192", m_LinguaAttiva)
        Case "0xc0000193" 'scadvaliditàacc
          motivo = Localizer.Traduzioni.Traduci("events.0xc0000193", m_LinguaAttiva)
        Case "0xc0000224" 'passwordcambiataallaprossima
          motivo = Localizer.Traduzioni.Traduci("events.0xc0000224", m_LinguaAttiva)
        Case "0xc0000234" 'utentebloccato
          motivo = Localizer.Traduzioni.Traduci("events.0xc0000234", m_LinguaAttiva)
        Case "0xc0000380" 'utentebloccato
          motivo = Localizer.Traduzioni.Traduci("events.0xc0000234", m_LinguaAttiva)
        Case "0xc0000413"
          motivo = Localizer.Traduzioni.Traduci("events.0xc0000413", m_LinguaAttiva)
      End Select
    End If
    Return motivo
  End Function

  ''' <summary>
  ''' Builds a label for an event and a flag marking it as a user event. When tipo is 0 it returns
  ''' the label; otherwise it returns CStr of the flag, which is "True" or "False". The first
  ''' If/ElseIf chain picks at most one branch, chosen by the logon type written in the text, then
  ''' by IDs 4800 to 4803, and otherwise from display. The independent Ifs that follow each
  ''' overwrite both values, so for an ID listed in several blocks the last matching block wins.
  ''' </summary>
  Public Shared Function CercaNomeLog(ByVal xtype As String, ByVal display As String, ByVal tipo As Byte, ByVal istanceId As String) As String
    Dim nomelog As String = String.Empty
    Dim UserLog As Boolean = False
    ' Each logon type is tested with three spellings of the key. A type such as 12 is not caught
    ' by an earlier test, because "logontype:1" is never tested and "logontype:2" is not contained
    ' in "logontype:12".
    If xtype.ToLower.Contains("tipodiaccesso:2") Or xtype.ToLower.Contains("tipoaccesso:2") Or xtype.ToLower.Contains("logontype:2") Then
      ' Only ID "4634" switches logon types 2, 3, 7 and 10 to their logoff labels.
      If istanceId = "4634" Then
        nomelog = Localizer.Traduzioni.Traduci("main.logoff.acutente", m_LinguaAttiva)
      Else
        nomelog = Localizer.Traduzioni.Traduci("main.nomel.acutente.bl", m_LinguaAttiva)
      End If
      UserLog = True
    ElseIf xtype.ToLower.Contains("tipodiaccesso:3") Or xtype.ToLower.Contains("tipoaccesso:3") Or xtype.ToLower.Contains("logontype:3") Then
      If istanceId = "4634" Then
        nomelog = Localizer.Traduzioni.Traduci("main.logoff.rete", m_LinguaAttiva)
      Else
        nomelog = Localizer.Traduzioni.Traduci("main.nomel.rete.bl", m_LinguaAttiva)
      End If
      UserLog = False
    ElseIf xtype.ToLower.Contains("tipodiaccesso:4") Or xtype.ToLower.Contains("tipoaccesso:4") Or xtype.ToLower.Contains("logontype:4") Then
      nomelog = "Login: Batch"
      UserLog = False
    ElseIf xtype.ToLower.Contains("tipodiaccesso:5") Or xtype.ToLower.Contains("tipoaccesso:5") Or xtype.ToLower.Contains("logontype:5") Then
      nomelog = Localizer.Traduzioni.Traduci("glo.nomel.logservizio.bl", m_LinguaAttiva)
      UserLog = False
    ElseIf xtype.ToLower.Contains("tipodiaccesso:6") Or xtype.ToLower.Contains("tipoaccesso:6") Or xtype.ToLower.Contains("logontype:6") Then
      nomelog = "Login: Proxy"
      UserLog = False
    ElseIf xtype.ToLower.Contains("tipodiaccesso:7") Or xtype.ToLower.Contains("tipoaccesso:7") Or xtype.ToLower.Contains("logontype:7") Then
      'accesso con sblocco screensaver
      If istanceId = "4634" Then
        nomelog = Localizer.Traduzioni.Traduci("main.logoff.unlock", m_LinguaAttiva)
      Else
        nomelog = Localizer.Traduzioni.Traduci("glo.nomel.sblocutente.bl", m_LinguaAttiva)
      End If
      UserLog = True
    ElseIf xtype.ToLower.Contains("tipodiaccesso:8") Or xtype.ToLower.Contains("tipoaccesso:8") Or xtype.ToLower.Contains("logontype:8") Then
      nomelog = Localizer.Traduzioni.Traduci("glo.nomel.accanonimo.bl", m_LinguaAttiva)
      UserLog = False
    ElseIf xtype.ToLower.Contains("tipodiaccesso:9") Or xtype.ToLower.Contains("tipoaccesso:9") Or xtype.ToLower.Contains("logontype:9") Then
      nomelog = Localizer.Traduzioni.Traduci("glo.nomel.avveseguib.bl", m_LinguaAttiva)
      UserLog = False
    ElseIf xtype.ToLower.Contains("tipodiaccesso:10") Or xtype.ToLower.Contains("tipoaccesso:10") Or xtype.ToLower.Contains("logontype:10") Then
      'accesso remoto ad altro computer
      If istanceId = "4634" Then
        nomelog = Localizer.Traduzioni.Traduci("main.logoff.acremoto", m_LinguaAttiva)
      Else
        nomelog = Localizer.Traduzioni.Traduci("main.nomel.acremoto.bl", m_LinguaAttiva)
      End If
      UserLog = True
    ElseIf xtype.ToLower.Contains("tipodiaccesso:11") Or xtype.ToLower.Contains("tipoaccesso:11") Or xtype.ToLower.Contains("logontype:11") Then
      UserLog = True
      nomelog = Localizer.Traduzioni.Traduci("taskmachine.acccache", m_LinguaAttiva)
    ElseIf xtype.ToLower.Contains("tipodiaccesso:12") Or xtype.ToLower.Contains("tipoaccesso:12") Or xtype.ToLower.Contains("logontype:12") Then
      UserLog = True
      nomelog = "Login: Cached Remote"
    ElseIf xtype.ToLower.Contains("tipodiaccesso:13") Or xtype.ToLower.Contains("tipoaccesso:13") Or xtype.ToLower.Contains("logontype:13") Then
      UserLog = True
      nomelog = "Login: Cached Unlock"
    ElseIf istanceId = "4800" Then 'bloccoutente
      nomelog = Localizer.Traduzioni.Traduci("glo.nomel.blocutente.bl", m_LinguaAttiva)
      UserLog = True
    ElseIf istanceId = "4801" Then 'sbloccoutente
      nomelog = Localizer.Traduzioni.Traduci("glo.nomel.sblocutente.bl", m_LinguaAttiva)
      UserLog = True
    ElseIf istanceId = "4802" Then 'bloccoscreens
      nomelog = Localizer.Traduzioni.Traduci("glo.nomel.blocscreens.bl", m_LinguaAttiva)
      UserLog = True
    ElseIf istanceId = "4803" Then 'sbloccoscreens
      nomelog = Localizer.Traduzioni.Traduci("glo.nomel.sblocscreens.bl", m_LinguaAttiva)
      UserLog = True
    Else
      'questione doppione...: display= "Avviso: " del cazzo
      If InStr(display, "\") > 1 Then
        nomelog = Localizer.Traduzioni.Traduci("glo.nomel.fileimport.bl", m_LinguaAttiva) & GetStringaLeft(display, "\")
      Else
        nomelog = display
      End If
    End If
    ' String.Replace is case-sensitive, so only a lowercase "login" in the label is changed.
    If istanceId = "4634" Then nomelog = nomelog.Replace("login", "logoff")

    'yellow.014 aggiunto kerberos
    If istanceId = "672" Or istanceId = "4768" Or istanceId = "4776" Then
      nomelog = "Login: Ticket"
      UserLog = False
    End If

    'cartelle condivise
    If istanceId = "5140" Or istanceId = "5145" Then  'modifica
      nomelog = Localizer.Traduzioni.Traduci("main.nomel.logcondiv.bl", m_LinguaAttiva)
      UserLog = True
    End If

    'accessi falliti
    If istanceId.ToString = "4625" Or istanceId.ToString = "18456" Or istanceId.ToString = "529" Then 'accesso fallito
      nomelog = Localizer.Traduzioni.Traduci("glo.nomel.logaccfall.bl", m_LinguaAttiva)
      UserLog = True
    End If


    'disconessione remota

    If istanceId.ToString = "4647" Or istanceId.ToString = "551" Then 'disconessione
      nomelog = Localizer.Traduzioni.Traduci("glo.logoff.disconess.bl", m_LinguaAttiva)
      UserLog = True
    End If


    'DameWare
    If istanceId.ToString = "111" Then
      nomelog = Localizer.Traduzioni.Traduci("glo.dameware.accrem.bl", m_LinguaAttiva)
      UserLog = True
    End If
    If istanceId.ToString = "112" Then
      nomelog = Localizer.Traduzioni.Traduci("glo.damaware.discon.bl", m_LinguaAttiva)
      UserLog = True
    End If
    If istanceId.ToString = "110" Then
      nomelog = Localizer.Traduzioni.Traduci("glo.damaware.accfallito.bl", m_LinguaAttiva)
      UserLog = True
    End If
    If istanceId.ToString = "4663" Or istanceId.ToString = "4656" Then
      nomelog = Localizer.Traduzioni.Traduci("glo.damaware.accfile.bl", m_LinguaAttiva)
      UserLog = True
    End If

    'TightVNC

    If istanceId.ToString = "257" Or istanceId.ToString = "258" Then
      'accesso nella vnc
      nomelog = Localizer.Traduzioni.Traduci("main.nomel.vncaccesso.bl", m_LinguaAttiva)
      UserLog = True
    End If

    'network policy
    If istanceId.ToString = "6273" Or istanceId.ToString = "6274" Or istanceId.ToString = "6275" Or istanceId.ToString = "6276" Or istanceId.ToString = "6279" Then
      nomelog = Localizer.Traduzioni.Traduci("glo.log.networpolfall", m_LinguaAttiva)
      UserLog = True
    End If

    ' Each block in this run sets UserLog to True and a translated label. For 4723/627, 4724/628,
    ' 4738/642, 4740/644 and 4767/671, this label is overwritten by the repeated blocks further
    ' down.
    If istanceId.ToString = "4720" Or istanceId.ToString = "624" Then
      nomelog = Localizer.Traduzioni.Traduci("glo.login.utentecreato", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4722" Or istanceId.ToString = "626" Then
      nomelog = Localizer.Traduzioni.Traduci("glo.login.utenteabilitato", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4723" Or istanceId.ToString = "627" Then
      nomelog = Localizer.Traduzioni.Traduci("glo.login.tentativopw", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4724" Or istanceId.ToString = "628" Then
      nomelog = Localizer.Traduzioni.Traduci("glo.login.resetpw", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4725" Or istanceId.ToString = "629" Then
      nomelog = Localizer.Traduzioni.Traduci("glo.login.utentedisabilitato", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4726" Or istanceId.ToString = "630" Then
      nomelog = Localizer.Traduzioni.Traduci("glo.login.utenteeliminato", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4738" Or istanceId.ToString = "642" Then
      nomelog = Localizer.Traduzioni.Traduci("glo.login.cambpw", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4740" Or istanceId.ToString = "644" Then
      nomelog = Localizer.Traduzioni.Traduci("glo.login.utbloc", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4767" Or istanceId.ToString = "671" Then
      nomelog = Localizer.Traduzioni.Traduci("glo.login.utsbloc", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4780" Or istanceId.ToString = "684" Then
      nomelog = Localizer.Traduzioni.Traduci("glo.login.aclabilitato", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4781" Or istanceId.ToString = "685" Then
      nomelog = Localizer.Traduzioni.Traduci("glo.login.utentemodificato", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4794" Then
      nomelog = Localizer.Traduzioni.Traduci("glo.login.dsrm", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "5376" Then
      nomelog = Localizer.Traduzioni.Traduci("glo.login.backup", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "5377" Then
      nomelog = Localizer.Traduzioni.Traduci("glo.login.restore", m_LinguaAttiva)
      UserLog = True
    End If

    ' Reads the error code after "errorcode:" or "codicedierrore:". A missing code, "0x0" or an
    ' unlisted code keeps the current label. Example: "errorcode:0xc000006a" selects
    ' glo.passwerr.bl. A key followed by no value yields the rest of the text, which matches no
    ' case.
    If istanceId.ToString = "4776" Then
      UserLog = True
      Dim codError As String = CercaInMessaggio(xtype.ToLower, "errorcode:", ":")
      If codError = "" Then codError = CercaInMessaggio(xtype, "codicedierrore:", ":")
      codError = codError.ToLower
      If codError <> "" And codError <> "0x0" Then
        Select Case codError
          Case "0xc0000064"  'nometutenteesistenzaripetuto
            nomelog = Localizer.Traduzioni.Traduci("glo.utsconosc.bl", m_LinguaAttiva)
          Case "0xc000006a"  'passwordutentesbagliata
            nomelog = Localizer.Traduzioni.Traduci("glo.passwerr.bl", m_LinguaAttiva)
          Case "0xc0000234"  'utentebloccato
            nomelog = Localizer.Traduzioni.Traduci("glo.utentblocc.bl", m_LinguaAttiva)
          Case "0xc0000072"  'utentedisabilitato
            nomelog = Localizer.Traduzioni.Traduci("glo.utendisabil.bl", m_LinguaAttiva)
          Case "0xc000002f"  'changepassword
            nomelog = Localizer.Traduzioni.Traduci("glo.fuoritempoper.bl", m_LinguaAttiva)
          Case "0xc0000070"  'restrizionequestoworkstation
            nomelog = Localizer.Traduzioni.Traduci("glo.restrizworkst.bl", m_LinguaAttiva)
          Case "0xc0000193"  'scadenzaaccount
            nomelog = Localizer.Traduzioni.Traduci("glo.accscad.bl", m_LinguaAttiva)
          Case "0xc0000071"  'scadenzapass
            nomelog = Localizer.Traduzioni.Traduci("glo.pwscad.bl", m_LinguaAttiva)
          Case "0xc0000224"  'obbligacambiopass
            nomelog = Localizer.Traduzioni.Traduci("glo.logf.bl", m_LinguaAttiva)
          Case "0xc0000225"  'erroreproblemaprogrammazione
            nomelog = Localizer.Traduzioni.Traduci("glo.bugwind.bl", m_LinguaAttiva)
          Case Else

        End Select
      End If

    End If

    ' Replaces the label with a generic failure text, then with a status-specific text when the
    ' code matches. The status is read the same way as in CercaStatus. Example: sub status
    ' 0xc000006a with "tipodiaccesso:3" in the text gives glo.af.pwer.bl followed by " (" plus
    ' proc.fail.3 plus ")".
    If istanceId.ToString = "4625" Or istanceId.ToString = "529" Then 'accesso fallito
      nomelog = Localizer.Traduzioni.Traduci("glo.acfallito.bl", m_LinguaAttiva)
      UserLog = True

      Dim Status As String
      Status = CercaInMessaggio(xtype.ToLower, "substatus:", "substatus:")
      If Status = "" Then Status = CercaInMessaggio(xtype.ToLower, "statosecondario:", "statosecondario:")
      If Status = "" Then Status = CercaInMessaggio(xtype.ToLower, "status:", "status:")
      If Status = "" Then Status = CercaInMessaggio(xtype.ToLower, "stato:", "stato:")

      Status = GetStringaLeft(Status, ":")
      Select Case Status
        Case "0xc0000064"  'nometutenteesistenzaripetuto
          nomelog = Localizer.Traduzioni.Traduci("glo.af.utscon.bl", m_LinguaAttiva)
        Case "0xc000006a"  'passwordutentesbagliata
          nomelog = Localizer.Traduzioni.Traduci("glo.af.pwer.bl", m_LinguaAttiva)
        Case "0xc000006d"  'ho aggiunto qui sopra 
          nomelog = Localizer.Traduzioni.Traduci("glo.af.utscon.bl", m_LinguaAttiva)
        Case "0xc0000234"  'userlocked
          nomelog = Localizer.Traduzioni.Traduci("glo.af.utbloc.bl", m_LinguaAttiva)
        Case "0xc0000072"  'accountdisabled
          nomelog = Localizer.Traduzioni.Traduci("glo.af.accfall.bl", m_LinguaAttiva)
        Case "0xc000006f"  'orariologinnonadatto
          nomelog = Localizer.Traduzioni.Traduci("glo.af.fuorior.bl", m_LinguaAttiva)
        Case "0xc0000070"  'restrizionequestoworkstation
          nomelog = Localizer.Traduzioni.Traduci("glo.af.pcnonaut.bl", m_LinguaAttiva)
        Case "0xc0000193" 'account expiration
          nomelog = Localizer.Traduzioni.Traduci("glo.af.utentscadut.bl", m_LinguaAttiva)
        Case "0xc0000071" 'expiredpassword
          nomelog = Localizer.Traduzioni.Traduci("glo.af.pwscad.bl", m_LinguaAttiva)
        Case "0xc0000133" 'tempo clock
          nomelog = Localizer.Traduzioni.Traduci("glo.af.ornonsicr.bl", m_LinguaAttiva)
        Case "0xc0000224" 'passwordmustchange
          nomelog = Localizer.Traduzioni.Traduci("glo.af.campwrich.bl", m_LinguaAttiva)
        Case "0xc000015b" 'utentenonadatto per qta accesso
          nomelog = Localizer.Traduzioni.Traduci("glo.af.utnonaut.bl", m_LinguaAttiva)
        Case Else

      End Select
      ' Only the "tipodiaccesso:" spelling adds a suffix. Each test is separate, so the text can
      ' gain more than one suffix if it holds several of these keys.
      If xtype.ToLower.Contains("tipodiaccesso:2") Then
        nomelog = nomelog & " (" & Localizer.Traduzioni.Traduci("proc.fail.2", m_LinguaAttiva) & ")"
      End If
      If xtype.ToLower.Contains("tipodiaccesso:3") Then
        nomelog = nomelog & " (" & Localizer.Traduzioni.Traduci("proc.fail.3", m_LinguaAttiva) & ")"
      End If
      If xtype.ToLower.Contains("tipodiaccesso:4") Then
        nomelog = nomelog & " (" & Localizer.Traduzioni.Traduci("proc.fail.4", m_LinguaAttiva) & ")"
      End If
      If xtype.ToLower.Contains("tipodiaccesso:5") Then
        nomelog = nomelog & " (" & Localizer.Traduzioni.Traduci("proc.fail.5", m_LinguaAttiva) & ")"
      End If
      If xtype.ToLower.Contains("tipodiaccesso:7") Then
        nomelog = nomelog & " (" & Localizer.Traduzioni.Traduci("proc.fail.7", m_LinguaAttiva) & ")"
      End If
      If xtype.ToLower.Contains("tipodiaccesso:8") Then
        nomelog = nomelog & " (" & Localizer.Traduzioni.Traduci("proc.fail.8", m_LinguaAttiva) & ")"
      End If
      If xtype.ToLower.Contains("tipodiaccesso:9") Then
        nomelog = nomelog & " (" & Localizer.Traduzioni.Traduci("proc.fail.9", m_LinguaAttiva) & ")"
      End If
      If xtype.ToLower.Contains("tipodiaccesso:10") Then
        nomelog = nomelog & " (" & Localizer.Traduzioni.Traduci("proc.fail.10", m_LinguaAttiva) & ")"
      End If
      If xtype.ToLower.Contains("tipodiaccesso:11") Then
        nomelog = nomelog & " (" & Localizer.Traduzioni.Traduci("proc.fail.11", m_LinguaAttiva) & ")"
      End If
    End If
    'FileMaker
    If istanceId.ToString = "730" Then 'accesso fallito
      nomelog = "FileMaker: Accesso Falito"
    ElseIf istanceId.ToString = "94" Then
      nomelog = "FileMaker: Accesso Eseguito"
    ElseIf istanceId.ToString = "98" Then
      nomelog = "FileMaker: Accesso Terminato"
    End If



    ' This is the second assignment for these five ID pairs. Because it runs later, it decides
    ' their returned label.
    If istanceId.ToString = "4723" Or istanceId.ToString = "627" Then
      nomelog = Localizer.Traduzioni.Traduci("main.nomel.logtentpasw.bl", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4724" Or istanceId.ToString = "628" Then
      nomelog = Localizer.Traduzioni.Traduci("main.nomel.logresetpw.bl", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4738" Or istanceId.ToString = "642" Then
      nomelog = Localizer.Traduzioni.Traduci("main.nomel.logcambpw.bl", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4740" Or istanceId.ToString = "644" Then
      nomelog = Localizer.Traduzioni.Traduci("main.nomel.logutbloc.bl", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4767" Or istanceId.ToString = "671" Then
      nomelog = Localizer.Traduzioni.Traduci("main.nomel.logutsbloc.bl", m_LinguaAttiva)
      UserLog = True
    End If
    ' Each ID in this run maps to the translation key "events." followed by the same ID, with
    ' UserLog set to True.
    If istanceId.ToString = "4727" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4727", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4728" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4728", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4729" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4729", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4730" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4730", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4731" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4731", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4732" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4732", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4733" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4733", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4734" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4734", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4735" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4735", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4737" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4737", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4754" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4754", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4755" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4755", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4756" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4756", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4757" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4757", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4758" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4758", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4764" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4764", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4744" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4744", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4745" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4745", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4746" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4746", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4747" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4747", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4748" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4748", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4749" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4749", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4750" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4750", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4751" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4751", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4752" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4752", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4753" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4753", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4759" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4759", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4760" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4760", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4761" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4761", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4762" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4762", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4763" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4763", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4739" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4739", m_LinguaAttiva)
      UserLog = True
    End If

    If istanceId.ToString = "4797" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4797", m_LinguaAttiva)
      UserLog = True
    End If

    ' The process and port tests run in order and each one overwrites the label, so port 445 wins
    ' over explorer.exe, which wins over lsass.exe. UserLog is True unless the text names one of
    ' the two executables checked just below.
    If istanceId.ToString = "4648" Then
      nomelog = Localizer.Traduzioni.Traduci("events.4648", m_LinguaAttiva)
      If xtype.ToLower.Contains("lsass.exe") Then nomelog = Localizer.Traduzioni.Traduci("events.4648.remote", m_LinguaAttiva)
      If xtype.ToLower.Contains("explorer.exe") Then nomelog = Localizer.Traduzioni.Traduci("events.4648.explorer", m_LinguaAttiva)
      If xtype.ToLower.Contains("porta:445") Then nomelog = Localizer.Traduzioni.Traduci("events.4648.smb", m_LinguaAttiva)
      If xtype.ToLower.Contains("port:445") Then nomelog = Localizer.Traduzioni.Traduci("events.4648.smb", m_LinguaAttiva)
      UserLog = True

      If xtype.ToLower.Contains("blogengine.exe") Then UserLog = False
      If xtype.ToLower.Contains("bloginventory.exe") Then UserLog = False

    End If

    ' Each ID in this run maps to the key "log." followed by the ID, with UserLog set to True.
    If istanceId.ToString = "4608" Then
      UserLog = True
      nomelog = Localizer.Traduzioni.Traduci("log.4608", m_LinguaAttiva)
    End If

    If istanceId.ToString = "4609" Then
      UserLog = True
      nomelog = Localizer.Traduzioni.Traduci("log.4609", m_LinguaAttiva)
    End If

    If istanceId.ToString = "4616" Then
      UserLog = True
      nomelog = Localizer.Traduzioni.Traduci("log.4616", m_LinguaAttiva)
    End If
    If istanceId.ToString = "4697" Then
      UserLog = True
      nomelog = Localizer.Traduzioni.Traduci("log.4697", m_LinguaAttiva)
    End If
    If istanceId.ToString = "4946" Then
      UserLog = True
      nomelog = Localizer.Traduzioni.Traduci("log.4946", m_LinguaAttiva)
    End If
    If istanceId.ToString = "4947" Then
      UserLog = True
      nomelog = Localizer.Traduzioni.Traduci("log.4947", m_LinguaAttiva)
    End If
    If istanceId.ToString = "4948" Then
      UserLog = True
      nomelog = Localizer.Traduzioni.Traduci("log.4948", m_LinguaAttiva)
    End If
    If istanceId.ToString = "4949" Then
      UserLog = True
      nomelog = Localizer.Traduzioni.Traduci("log.4949", m_LinguaAttiva)
    End If
    If istanceId.ToString = "4950" Then
      UserLog = True
      nomelog = Localizer.Traduzioni.Traduci("log.4950", m_LinguaAttiva)
    End If
    If istanceId.ToString = "4954" Then
      UserLog = True
      nomelog = Localizer.Traduzioni.Traduci("log.4954", m_LinguaAttiva)
    End If
    If istanceId.ToString = "4956" Then
      UserLog = True
      nomelog = Localizer.Traduzioni.Traduci("log.4956", m_LinguaAttiva)
    End If
    If istanceId.ToString = "4957" Then
      UserLog = True
      nomelog = Localizer.Traduzioni.Traduci("log.4957", m_LinguaAttiva)
    End If
    If istanceId.ToString = "4958" Then
      UserLog = True
      nomelog = Localizer.Traduzioni.Traduci("log.4958", m_LinguaAttiva)
    End If
    If istanceId.ToString = "4825" Then
      UserLog = True
      nomelog = Localizer.Traduzioni.Traduci("log.4825", m_LinguaAttiva)
    End If
    ' tipo selects the output: 0 returns the label, and any other value returns "True" or "False"
    ' from CStr.
    If tipo = 0 Then
      Return nomelog
    Else
      Return CStr(UserLog)
    End If
  End Function

  ''' <summary>
  ''' Returns a flag that starts as isLogin and is then changed by a fixed sequence of rules on the
  ''' ID, user name, category and text. Every rule only assigns a value, so when several rules
  ''' match, the last one decides. Example: UserLog "pc01$" with ID 4720 is set True by the ID list
  ''' and then back to False by the "$" rule near the end. Category comparisons are exact for some
  ''' IDs and case-insensitive for others.
  ''' </summary>
  Public Shared Function CercaEccezioni(ByVal EventID As String, ByVal UserLog As String,
                                       ByVal IsAdmin As Byte, ByVal Cat As String, ByVal xType As String, ByVal isLogin As Boolean) As Boolean


    '' EVENTI IGNORATI EVENTLOG
    Dim nolog As Boolean = isLogin

    ' 1102 - cancellazione manuale audit log
    If EventID = "1102" And (UserLog <> "system" And UserLog <> "nt authority") Then nolog = True
    ' With the line above, ID 1102 ends True only when the user is neither "system", "nt
    ' authority" nor the name of the account running this process. These comparisons are
    ' case-sensitive.
    If EventID = "1102" And UserLog = Environment.UserName Then nolog = False
    If EventID = "1102" And (UserLog = "system" Or UserLog = "nt authority") Then nolog = False

    'yellow.010 18453 18454 KERBEROS 
    If EventID = "18453" Or EventID = "18454" Then
      ' For 18453 and 18454 the flag is forced to False only when IsAdmin is 0; otherwise it keeps
      ' its value.
      If IsAdmin = 0 Then
        nolog = False
      End If
    End If
    'yellow.011 aggiunto eccezione per 4625
    If EventID = "4625" And UserLog = "86400" Then
      nolog = False
    End If

    If EventID = "5156" Then
      If UserLog = "5152" Then
        nolog = False
      End If
    End If

    ' Any occurrence of "kerberos" in the text, in any case, clears the flag for 4625.
    If EventID = "4625" Then
      If InStr(xType.ToLower, "kerberos") > 0 Then
        nolog = False
      End If
    End If

    'yellow.012 no log per tightvnc 258 nella categoria INFORMATION
    If EventID = "258" And Cat = "0" Then
      nolog = False
    End If
    'yellow.013 no log per 257 in categoria error, parentesi giustamente aperta due volte??
    If EventID = "257" And Cat.ToLower = "error" Then
      nolog = False
    End If
    If EventID = "257" And Cat.ToLower = "errore" Then
      nolog = False
    End If

    If EventID = "5140" Then
      ' InStr > 1 requires a "$" after the first character of the user name.
      If InStr(UserLog, "$") > 1 Then
        nolog = False
      End If
    End If

    If nolog = True And (EventID = "4648" And InStr(UserLog, "$")) = 0 Then nolog = True


    ' From here on, the ID lists force True and undo any False set by the rules above. Only the
    ' rules after them can clear it again.
    If EventID = "6272" Or EventID = "6273" Or EventID = "6274" Or EventID = "6275" Or EventID = "6276" Or EventID = "6277" Or EventID = "6279" Or EventID = "6280" Then
      nolog = True
    End If

    If EventID = "4723" Or EventID = "4724" Or EventID = "627" Or EventID = "628" Or EventID = "4738" Or EventID = "642" Or EventID = "4740" Or EventID = "644" Or EventID = "4767" Or EventID = "671" Then
      nolog = True
    End If


    If EventID = "4727" Or EventID = "4730" Or EventID = "4728" Or EventID = "4729" Or EventID = "4731" Or EventID = "4733" Or EventID = "4734" Or EventID = "4737" Or
      EventID = "4754" Or EventID = "4755" Or EventID = "4756" Or EventID = "4757" Or EventID = "4758" Or EventID = "4764" Or EventID = "4744" Or EventID = "4745" Or EventID = "4746" Or EventID = "4747" Or
      EventID = "4748" Or EventID = "4749" Or EventID = "4750" Or EventID = "4751" Or EventID = "4752" Or EventID = "4753" Or EventID = "4759" Or EventID = "4760" Or EventID = "4761" Or EventID = "4762" Or
      EventID = "4763" Or EventID = "4739" Or EventID = "4797" Then
      nolog = True
    End If


    If EventID = "4720" Or EventID = "4722" Or EventID = "4781" Then
      nolog = True
    End If

    If EventID = "4778" Then
      nolog = True
    End If


    'tightvnc
    If EventID = "258" And Cat = "Information" Then
      nolog = False
    End If
    'yellow.013 no log per 257 in categoria error, parentesi giustamente aperta due volte??
    If EventID = "257" And Cat.ToLower = "error" Then
      nolog = False
    End If

    'tightvnc
    If EventID = "307" And Cat = "Information" Then
      ' ID 307 in category "Information", matched with exact case, is forced to True.
      nolog = True
    End If


    'yellow.013 no log per accesso macchine
    If InStr(UserLog, "$") > 1 And EventID <> "4625" And EventID <> "4663" Then nolog = False
    ' These name checks, together with the "$" rule on the line above, run after every ID list and
    ' so override it. The "$" rule clears the flag for any ID except 4625 and 4663 when a "$"
    ' follows the first character of the name.
    If UserLog = "accessoanonimo" Then
      nolog = False
    ElseIf UserLog = "anonymouslogin" Then
      nolog = False
    End If

    'yellow.014 aggiunto codice eccezione errori login kerberos 4776
    Dim codError As String = CercaInMessaggio(xType, "errorcode:", ":")
    If codError = "" Then codError = CercaInMessaggio(xType, "codicedierrore:", ":")
    ' The error code is read for every event, but it only counts for 4776. A missing code or "0x0"
    ' leaves the flag as it is, and any other value sets True. Example: "errorcode:0xc000006a"
    ' gives True.
    If EventID = "4776" And (codError <> "" And codError <> "0x0") Then
      nolog = True
    End If

    ' As the last rule, this makes 642 with category "Application" end False, even though the ID
    ' list above set it True.
    If EventID = "642" And Cat = "Application" Then
      nolog = False
    End If

    Return nolog

  End Function

End Class
