''' <summary>
''' Checks the shared lookups of TransEvents on Windows security event texts: the user name, the
''' failure reason, the event label and whether an event is reported. Each message is kept compact
''' and passed through Evento before the call. xUnit makes a new instance for each test, so the
''' constructor rewrites config.xml with Italian before every test, and expected texts are Italian.
''' The single English check runs in its own AppDomain, which rewrites the file to en.
''' </summary>
Public Class TransEventsTests

    ' Messages as the callers pass them: spaces and tabs dropped, one field a line ("|" here).
    Private Const Accesso As String = "An account was successfully logged on.||Subject:|	Account Name:		WS01$||Logon Information:|	Logon Type:		2||New Logon:|	Account Name:		Bob|	Account Domain:		CORP"
    Private Const Fallito As String = "An account failed to log on.||Subject:|	Account Name:		-||Logon Type:			3||Failure Information:|	Status:			0xC000006D|	Sub Status:		0xC000006A"
    Private Const Credenziali As String = "A logon was attempted using explicit credentials.||Subject:|	Account Name:		bob||Account Whose Credentials Were Used:|	Account Name:		admin||Process Information:|	Process Name:		C:\Windows\System32\lsass.exe||Network Information:|	Port:			445"

    ' TransEvents reads Lingua once, from config.xml in My.Application.Info.DirectoryPath. The test
    ' host has no entry assembly, so on Mono that is the folder of BlogEvents.dll as loaded.
    Private Shared ReadOnly Cartella As String = Path.GetDirectoryName(GetType(TransEvents).Assembly.Location)

    Public Sub New()
        ScriviLingua("it")
    End Sub

    Private Shared Sub ScriviLingua(ByVal lingua As String)
        File.WriteAllText(Path.Combine(Cartella, "config.xml"), "<configuration><Lingua valore=""" & lingua & """ /></configuration>")
    End Sub

    Private Shared Function Evento(ByVal testo As String) As String
        Return testo.Replace(" ", "").Replace(vbTab, "").Replace("|", vbCrLf)
    End Function

    <Fact>
    Public Sub CercaUserLogTakesTheAccountOfTheNewLogon()
        ' The Subject's WS01$ is passed over for the New Logon account. The expected "bob", taken
        ' from "Bob", shows the name comes back lowercased.
        Assert.Equal("bob", TransEvents.CercaUserLog("", Evento(Accesso)))
    End Sub

    <Fact>
    Public Sub CercaUserLogTriesSpecificKeysBeforeGeneralOnes()
        ' The client user is preferred to the primary one, and the target user to the logged-on
        ' one.
        Assert.Equal("bob", TransEvents.CercaUserLog("", Evento("Privileged object operation:|Primary User Name: WS01$|Client User Name: bob")))
        Assert.Equal("admin", TransEvents.CercaUserLog("", Evento("Logged on user:|User Name: bob|User whose credentials were used:|Target User Name: admin")))
        Assert.Equal("admin", TransEvents.CercaUserLog("", Evento(Credenziali)))
    End Sub

    <Fact>
    Public Sub CercaUserLogReadsTheLoginFailedForm()
        ' The name here is the text between quotes in the message.
        Assert.Equal("sa", TransEvents.CercaUserLog("", Evento("Login failed for user 'sa'. Reason: Password did not match that for the login provided. [CLIENT: 10.0.0.5]")))
    End Sub

    <Fact>
    Public Sub CercaStatusGivesTheReasonOfTheSubStatus()
        Assert.Equal("Accesso utente con password non valida", TransEvents.CercaStatus(Evento(Fallito), "4625"))
    End Sub

    <Fact>
    Public Sub CercaStatusIsEmptyForAnUnlistedStatusOrAnotherEvent()
        ' The first case has an unlisted sub status; the second has the listed one but event 4624.
        Assert.Equal("", TransEvents.CercaStatus(Evento(Fallito.Replace("0xC000006A", "0xC0000999")), "529"))
        Assert.Equal("", TransEvents.CercaStatus(Evento(Fallito), "4624"))
    End Sub

    <Fact>
    Public Sub CercaNomeLogGivesTheLabelOrTheUserLogFlag()
        Assert.Equal("Login: Accesso utente", TransEvents.CercaNomeLog(Evento(Accesso), "Security", 0, "4624"))
        ' A fourth argument of 1 returns the user-log flag as the text "True" or "False" instead
        ' of the label.
        Assert.Equal("True", TransEvents.CercaNomeLog(Evento(Accesso), "Security", 1, "4624"))
    End Sub

    <Fact>
    Public Sub CercaNomeLogSpeaksTheLanguageOfConfigXml()
        Assert.Equal("Accesso Fallito - Password errata (Risorse Rete)", TransEvents.CercaNomeLog(Evento(Fallito.Replace("Logon Type", "Tipo di accesso")), "Security", 0, "4625"))
        ' A second AppDomain reads config.xml afresh.
        Dim dominio As AppDomain = AppDomain.CreateDomain("en", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            dominio.DoCallBack(AddressOf EtichettaInInglese)
            Assert.Equal("Login Failed - Password Incorrect (Network)", dominio.GetData("etichetta"))
        Finally
            AppDomain.Unload(dominio)
        End Try
    End Sub

    Private Shared Sub EtichettaInInglese()
        ScriviLingua("en")
        ' This runs inside the new domain, where TransEvents is loaded afresh after the file says
        ' en.
        AppDomain.CurrentDomain.SetData("etichetta", TransEvents.CercaNomeLog(Evento(Fallito.Replace("Logon Type", "Tipo di accesso")), "Security", 0, "4625"))
    End Sub

    <Fact>
    Public Sub CercaNomeLogLetsTheLaterRuleWin()
        Assert.Equal("Login: Accesso SMB con credenziali esplicite", TransEvents.CercaNomeLog(Evento(Credenziali), "Security", 0, "4648"))
        ' Only the process name differs, and that alone turns the flag to False.
        Assert.Equal("False", TransEvents.CercaNomeLog(Evento(Credenziali.Replace("lsass", "blogengine")), "Security", 1, "4648"))
    End Sub

    <Fact>
    Public Sub CercaEccezioniReportsAFailedLogonButNotAMachineAccount()
        Assert.True(TransEvents.CercaEccezioni("4625", "mario", 0, "Security", Evento(Fallito), True))
        ' The account ending in $ is not reported.
        Assert.False(TransEvents.CercaEccezioni("4624", "ws01$", 0, "Security", Evento(Accesso), True))
    End Sub

    <Fact>
    Public Sub CercaEccezioniLetsTheLaterRuleWin()
        Assert.False(TransEvents.CercaEccezioni("4738", "ws01$", 0, "Security", "", False))
        Assert.False(TransEvents.CercaEccezioni("642", "bob", 0, "Application", "", True))
    End Sub

End Class
