' BusinessSysLog.exe, config.xml and dbLogger.db sit in the test's output folder (My.Application
' .Info.DirectoryPath); the log and tmp\ go to Application.StartupPath, the test host's folder.
Public Class BlogTests
    Private Shared ReadOnly Cartella As String = Path.GetDirectoryName(GetType(blog).Assembly.Location)
    ''' <summary>
    ''' On Mono, only Initial Catalog matters here; the Data Source value is never used.
    ''' </summary>
    Private Shared ReadOnly Db As New OleDbDataAccess("Initial Catalog=dbLogger;Data Source=x")
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>
    ''' Every test gets a fresh database: the file is deleted and schema.sql is replayed. Because
    ''' statements are split at each ";", none may contain a ";" inside a literal.
    ''' </summary>
    Public Sub New()
        Configura("True")
        File.Delete(Path.Combine(Cartella, "dbLogger.db"))
        For Each st As String In File.ReadAllText(Path.Combine(Cartella, "schema.sql")).Split(";"c)
            If st.Trim <> "" Then Db.EseguiNonQuery(st)
        Next
    End Sub

    ' UtenteBlog encrypted with the program's own key, taken from a blog.
    Private Shared Sub Configura(wizFinito As String)
        ' The private field Cry of a new blog is read by reflection, so UtenteBlog is encrypted
        ' with the program's own key.
        Dim cry As VelviRo.Crypto = GetType(blog).GetField("Cry", Flags).GetValue(New blog())
        File.WriteAllText(Path.Combine(Cartella, "config.xml"), "<configuration><Lingua valore=""en"" />" &
            "<WizFinito valore=""" & wizFinito & """ /><ServerSysLog valore=""True"" />" &
            "<UtenteBlog valore=""" & cry.EncryptData("acme") & """ /></configuration>")
    End Sub

    Private Shared Function Avvia() As String
        Dim log As String = Path.Combine(Cartella, "RegSysLog.log")
        File.Delete(log)
        ' The program runs as a separate process under mono, with up to 60 seconds to exit. The
        ' log was deleted first, so only this run's lines are read.
        Using p As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(Cartella, "BusinessSysLog.exe") & """") With {.UseShellExecute = False})
            Assert.True(p.WaitForExit(60000))
        End Using
        Return File.ReadAllText(log)
    End Function

    Private Shared Sub Amministratore(utente As String, nome As String, wutente As String)
        ' Parameters bind by position to the three "?" markers, and exactly one row must be
        ' inserted.
        Assert.Equal(1, Db.EseguiNonQuery("insert into AMMINISTRATORI (UTENTE, NOMINATIVO, WUTENTE) values (?, ?, ?)",
            Db.OttieniParametro("UTENTE", utente), Db.OttieniParametro("NOMINATIVO", nome), Db.OttieniParametro("WUTENTE", wutente)))
    End Sub

    <Fact>
    Public Sub StartLogsWhyItStopsAndExits()
        Configura("False")
        Assert.Contains("wizard not finished, exiting", Avvia())
        Configura("True")
        Assert.Contains("Licence not valid: syslog is not enabled for the user, exiting", Avvia())
        ' With no UTENTI row for acme, the second run stops at the licence check. This row allows
        ' syslog but carries an expiry already past, so the third run stops before listening.
        Db.EseguiNonQuery("insert into UTENTI (UTENTE, SCADENZA, ISDEBUG, SYSLOG) values (?, ?, 0, 1)",
            Db.OttieniParametro("UTENTE", "acme"), Db.OttieniParametro("SCADENZA", New Date(2020, 3, 1)))
        Dim log As String = Avvia()
        Assert.Contains("Expiry found: ", log)
        Assert.Contains("licenza.scaduta", log)
        Assert.DoesNotContain("Listening", log)
    End Sub

    <Fact>
    Public Sub DataLayerRunsTheSqlWithItsParameters()
        Amministratore("mrossi", "Mario Rossi", "acme")
        Amministratore("lverdi", Nothing, "acme")
        Dim ds As DataSet = Db.OttieniDataSet("select UTENTE, NOMINATIVO from AMMINISTRATORI where WUTENTE = ? order by UTENTE", False, Db.OttieniParametro("WUTENTE", "acme"))
        Assert.Equal(2, ds.Tables(0).Rows.Count)
        ' lverdi sorts first, and its Nothing name was stored as NULL.
        Assert.Equal(DBNull.Value, ds.Tables(0).Rows(0)("NOMINATIVO"))
        Using r As IDataReader = Db.EseguiReader("select NOMINATIVO from AMMINISTRATORI where UTENTE = ? and WUTENTE = ?",
                                                  Db.OttieniParametro("UTENTE", "mrossi"), Db.OttieniParametro("WUTENTE", "acme"))
            Assert.True(r.Read())
            Assert.Equal("Mario Rossi", r(0))
            Assert.False(r.Read())
        End Using
    End Sub

    <Fact>
    Public Sub ListenerWritesEachLoginAsAnEncryptedLogItemUntilTheServiceStops()
        Amministratore("mrossi", "Mario Rossi", "acme")
        Amministratore("lverdi", "Luca Verdi", "altro")
        Dim tmp As String = Path.Combine(Windows.Forms.Application.StartupPath, "tmp")
        Dim log As String = Path.Combine(Windows.Forms.Application.StartupPath, "RegSysLog.log")
        If Directory.Exists(tmp) Then Directory.Delete(tmp, True)
        File.Delete(log)
        Dim servizio As String = Path.Combine(Path.GetTempPath(), "JalleRiaService.lock")
        ' The lock file, holding this process's id, stands for the running service. The listener
        ' is expected to stop once the file is gone and another packet arrives.
        File.WriteAllText(servizio, Process.GetCurrentProcess().Id.ToString)
        Dim porta As Integer
        ' Binding to port 0 lets the system choose a free port, which is released for the
        ' listener.
        Using u As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            porta = CType(u.Client.LocalEndPoint, IPEndPoint).Port
        End Using
        Dim b As New blog()
        ' ListenForSyslogs is private, so it is called by reflection. It runs on a background
        ' thread so that a hang cannot keep the test host alive.
        Dim t As New Threading.Thread(Sub() GetType(blog).GetMethod("ListenForSyslogs", Flags).Invoke(b, {porta}))
        t.IsBackground = True
        t.Start()
        ' Sending starts only once the log names the port, since UDP packets sent before the
        ' socket is bound are lost.
        Aspetta(Function() File.Exists(log) AndAlso File.ReadAllText(log).Contains("Listening for syslog packets on UDP port " & porta))
        Dim accesso As String = "<38>Dec 15 10:00:01 web1 sshd[1234]: Accepted password for mrossi from 10.0.0.5 port 50022 ssh2"
        Using s As New UdpClient()
            For Each riga As String In {"<30>Dec 15 10:00:00 web1 systemd[1]: Started Daily apt upgrade and clean activities.", accesso,
                                        "<38>Dec 15 10:00:02 web1 sshd[1235]: Failed password for gbianchi from 10.0.0.6 port 50023 ssh2",
                                        "<14>Dec 15 10:00:03 nas1 audit: Event: login success, Users: lverdi, Source IP: 10.0.0.7, Connection type: SAMBA",
                                        "<13>Dec 15 10:00:04 ups1 UPS: 0x0109 on battery",
                                        "<14>Dec 15 10:00:05 gw1 goSuspend-Session: Session suspended successfully with ID jdoe"}
                ' ASCII gives one byte per character, so the string length is the byte count.
                s.Send(Text.Encoding.ASCII.GetBytes(riga), riga.Length, "127.0.0.1", porta)
            Next
            ' Six packets give five items, because the systemd line writes none.
            Aspetta(Function() Voci(tmp).Count = 5)
            File.Delete(servizio)
            ' This packet wakes the receive loop after the lock file is gone. The thread must then
            ' end, and the final count shows that the packet adds no item.
            s.Send(Text.Encoding.ASCII.GetBytes(accesso), accesso.Length, "127.0.0.1", porta)
            Assert.True(t.Join(30000))
        End Using
        ' The expected host is the DNS name of the sender's address, not the host field of the
        ' syslog line.
        Dim host As String = Dns.GetHostEntry("127.0.0.1").HostName
        Dim lette As List(Of String) = Voci(tmp)
        ' The suspended session's user; the word "successful" in it gives it the login's event id.
        Assert.Equal(1, lette.RemoveAll(Function(v) v.Split(" "c)(1) = "jdoe"))
        ' Only mrossi is flagged as an administrator with a name, since lverdi's AMMINISTRATORI
        ' row belongs to "altro", not to the configured "acme". An empty NomeAdmin leaves a
        ' trailing space.
        Assert.Equal({"540 lverdi " & host & " 0 ", "540 mrossi " & host & " 1 Mario Rossi",
                      "552 gbianchi " & host & " 0 ", "800 UPS " & host & " 0 "}, lette)
        Directory.Delete(tmp, True)
        File.Delete(log)
    End Sub

    ' IDEvent, User, Host, IsAdmin and NomeAdmin of each LogItem under tmp\, decrypted.
    Private Shared Function Voci(tmp As String) As List(Of String)
        Dim out As New List(Of String)
        If Not Directory.Exists(tmp) Then Return out
        For Each f As String In Directory.GetFiles(tmp)
            Dim doc As New XmlDocument()
            doc.Load(f)
            For Each item As XmlElement In doc.DocumentElement.ChildNodes
                out.Add(String.Join(" ", From n In {"IDEvent", "User", "Host", "IsAdmin", "NomeAdmin"}
                                         Select blog.CryXml.DecryptData(item(n).InnerText)))
            Next
        Next
        ' The ordinal sort makes the comparison independent of file and arrival order.
        out.Sort(StringComparer.Ordinal)
        Return out
    End Function

    Private Shared Sub Aspetta(fatto As Func(Of Boolean))
        ' The check is polled up to 300 times, 100 ms apart, about 30 seconds in all. An exception
        ' while polling counts as not yet done.
        For i As Integer = 1 To 300
            Try
                If fatto() Then Return
            Catch ex As Exception ' a file still being written
            End Try
            Threading.Thread.Sleep(100)
        Next
        ' The last call sits outside the Try, so a timeout fails the test with its assertion or
        ' its real exception.
        Assert.True(fatto())
    End Sub

End Class
