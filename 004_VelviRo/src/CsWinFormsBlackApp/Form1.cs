/*
 * Runs a small updater window. Pressing the button checks for the application executables beside
 * the program and stops two Windows services if they are running. It then runs an interactive
 * update through the Update controller and tries to start JalleRiaService again. Interface text
 * comes from translate.xml through TranslateManager, in the language stored under the Lingua key
 * of config.xml. Both managers are static and created once with the class, so every form instance
 * shares them.
 */
using System;
using System.ServiceProcess;
using System.Threading;
using System.Windows.Forms;
using DevExpress.LookAndFeel;
using DevExpress.XtraEditors;

namespace VelviRo.CsWinFormsBlackApp
{

public partial class Form1 : XtraForm
{
    public static string FileTraduzione = VelviRo.My.MyProject.Application.Info.DirectoryPath + @"\translate.xml";
    private static TranslateManager TR = new TranslateManager(FileTraduzione, false);
    public static string FileConfigurazione = VelviRo.My.MyProject.Application.Info.DirectoryPath + @"\config.xml";
    /// <summary>
    /// Backup is on and encryption off, so config.xml stays plain XML and each save keeps the
    /// previous file as config.xml.bak.
    /// </summary>
    private static ConfigManager CR = new ConfigManager(FileConfigurazione, true);

    public Form1()
    {
        Load += Form1_Load;
        FormClosing += Form1_FormClosing;
        InitializeComponent();
        // BtnUpdate exists only after InitializeComponent, and this replaces the designer's
        // caption with the text for the active language.
        BtnUpdate.Text = Traduci("form.btnupdate.text", LinguaAttiva);
    }

    public static string Traduci(string chiave, string lang)
    {
        // Keys are lowercased before lookup, so element names in translate.xml must be lowercase;
        // a missing key or language yields an empty string.
        return IfNull(TR.LeggiValore(chiave.ToLower(), lang), "");
    }


    public static string LinguaAttiva
    {
        get
        {
            // Falls back to en when the Lingua setting is missing or empty, or when reading
            // config.xml throws.
            string l;
            try
            {
                l = IfNull(CR.LeggiValoreConfig("Lingua"), "en");
            }
            catch (Exception ex)
            {
                l = "en";
            }

            return l;
        }
    }

    /// <summary>
    /// Null, DBNull.Value and any value whose text is empty all return valorenull; IfNull(null,
    /// "en") gives "en".
    /// </summary>
    public static string IfNull(object valore, string valorenull = "")
    {
        string r;
        if (valore is null || valore == DBNull.Value || valore.ToString() == string.Empty)
        {
            r = valorenull;
        }
        else
        {
            r = valore.ToString();
        }

        return r;
    }


    private void BtnUpdate_Click(object sender, EventArgs e)
    {

        bool esisteJalleRiaCloud = System.IO.File.Exists(Application.StartupPath + @"\jalleriacloud.exe");
        bool esisteBlogService = System.IO.File.Exists(Application.StartupPath + @"\blogservice.exe");
        bool jalleRiaServiceAttivo = StatoServizio("JalleRiaService", "");
        bool blogServiceAttivo = StatoServizio("BLogService", "");

        // Finding blogservice.exe only shows an error message, and the update still goes ahead
        // below if jalleriacloud.exe exists.
        if (esisteBlogService)
            MessageBox.Show(Traduci("msg.blogupdater.uno", LinguaAttiva),
                Traduci("msg.blogupdater.due", LinguaAttiva), MessageBoxButtons.OK, MessageBoxIcon.Error);

        if (!esisteJalleRiaCloud)
        {
            MessageBox.Show(Traduci("msg.blogupdater.tre", LinguaAttiva),
                Traduci("msg.blogupdater.quattro", LinguaAttiva), MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
        else
        {
            // A service is stopped only if StatoServizio found it running, and its status is
            // refreshed again just before Stop is called.
            if (blogServiceAttivo)
            {
                var Servizio = new ServiceController("BLogService");
                Servizio.Refresh();
                if (Servizio.Status == ServiceControllerStatus.Running)
                    Servizio.Stop();
                Servizio.Dispose();
            }

            if (jalleRiaServiceAttivo)
            {
                var Servizio = new ServiceController("JalleRiaService");
                Servizio.Refresh();
                if (Servizio.Status == ServiceControllerStatus.Running)
                    Servizio.Stop();
                Servizio.Dispose();
            }

            // Stop only sends the request, so a fixed 10-second pause, which blocks the UI thread,
            // comes before the update runs.
            Thread.Sleep(10000);

            Update.UpdateInteractive(this);

            // Checks once a second, for up to 10 seconds, until the service reports Running. If the
            // service cannot start, the form responds again with the service stopped.
            int tentativi = 0;
            while (StatoServizio("JalleRiaService", "") == false && tentativi++ < 10)
            {
                var Servizio = new ServiceController("JalleRiaService");
                Servizio.Refresh();
                // Start is sent only from Stopped, so a service still starting from an earlier
                // pass is not started twice.
                if (Servizio.Status == ServiceControllerStatus.Stopped)
                    Servizio.Start();
                Servizio.Dispose();
                Thread.Sleep(1000);
            }
        }
    }

    private bool StatoServizio(string nomeServizio, string macchina)
    {
        bool attivo = false;
        // An empty or null machine name scans the local computer.
        ServiceController[] servizi = string.IsNullOrEmpty(macchina)
            ? ServiceController.GetServices()
            : ServiceController.GetServices(macchina);
        foreach (var Servizio in servizi)
        {
            // Matching is on the exact service name. A service that is not installed, or is in any
            // state other than Running, leaves the result false.
            if (Servizio.ServiceName == nomeServizio)
            {
                if (Servizio.Status == ServiceControllerStatus.Running)
                    attivo = true;
                else
                    attivo = false;
                Servizio.Close();
                break;
            }
        }

        return attivo;
    }

    private void Form1_Load(object sender, EventArgs e)
    {

    }

    private void BtnUpdate_CursorChanged(object sender, EventArgs e)
    {
    }

    private void Form1_FormClosing(object sender, FormClosingEventArgs e)
    {
    }
}
}
