/*
 * Runs VelviRo's Form1 in a child process and checks the lines it prints. The test assembly is
 * itself an executable whose Driver opens the form. Each test first writes config.xml and the
 * chosen empty executables beside it, then runs the driver. The service tests start
 * JalleRiaService through ServiceController and compare the pid in its lock file before and after
 * the update.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.ServiceProcess;
using System.Threading;
using System.Windows.Forms;
using VelviRo.CsWinFormsBlackApp;
using Xunit;

namespace VelviRo.Tests
{
    /// <summary>The updater's process: opens Form1, prints its title and button text; with "click",
    /// presses the button, closing each message it shows and printing its caption and the
    /// JalleRiaService status at that moment.</summary>
    internal static class Driver
    {
        /// <summary>
        /// Any argument at all means click; only args.Length is checked.
        /// </summary>
        private static void Main(string[] args)
        {
            var form = new Form1();
            var seen = new List<string>();
            // A Windows Forms timer ticks on the UI thread. That thread keeps pumping while a
            // modal message box blocks PerformClick, so the timer can close the boxes the click
            // opens.
            var timer = new System.Windows.Forms.Timer { Interval = 200 };
            timer.Tick += (s, e) =>
            {
                // ToList copies the open forms first, since Close removes them from OpenForms
                // during the loop.
                foreach (var f in Application.OpenForms.Cast<Form>().Where(f => f != form).ToList())
                {
                    // The status is read while the message is up, which lets the tests see whether
                    // the service was stopped at that moment.
                    seen.Add(f.Text + "|" + new ServiceController("JalleRiaService").Status);
                    f.Close();
                }
            };
            form.Shown += (s, e) =>
            {
                seen.Add(form.Text + "|" + form.Controls["BtnUpdate"].Text);
                timer.Start();
                // PerformClick runs the click handler synchronously and returns only after every
                // message it shows has been closed.
                if (args.Length > 0) ((Button)form.Controls["BtnUpdate"]).PerformClick();
                // Closing the form ends Application.Run, and only then are the collected lines
                // printed.
                form.Close();
            };
            Application.Run(form);
            seen.ForEach(Console.WriteLine);
        }
    }

    public class UpdaterTests
    {
        private static readonly string Dir = AppDomain.CurrentDomain.BaseDirectory;
        private static readonly string Lock = Path.Combine(Path.GetTempPath(), "JalleRiaService.lock");
        // A display connection held for the whole run: Xvfb resets when its last client leaves, and
        // an updater started meanwhile cannot open the display.
        private static readonly Screen Display = Screen.PrimaryScreen;

        private static string[] RunUpdater(string lingua, bool click, params string[] files)
        {
            // A null lingua writes an empty configuration, so the form falls back to its default
            // language.
            File.WriteAllText(Path.Combine(Dir, "config.xml"), lingua == null
                ? "<configuration/>" : "<configuration><Lingua valore=\"" + lingua + "\"/></configuration>");
            // Each of the two files is created empty when listed and deleted otherwise, so one
            // test's file does not carry into the next.
            foreach (var f in new[] { "jalleriacloud.exe", "blogservice.exe" })
                if (files.Contains(f)) File.WriteAllText(Path.Combine(Dir, f), ""); else File.Delete(Path.Combine(Dir, f));
            var info = new ProcessStartInfo(Path.Combine(Dir, "VelviRo.Tests.exe"), click ? "click" : "")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true
            };
            using (var p = Process.Start(info))
            {
                if (!p.WaitForExit(60000)) p.Kill(); // an updater that hangs prints nothing
                // Console.WriteLine ends lines with '\n' here; removing empty entries drops the
                // piece after the final newline.
                return p.StandardOutput.ReadToEnd().Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
            }
        }

        /// <summary>Starts JalleRiaService under mono-service and gives its pid.</summary>
        private static string StartService()
        {
            var service = new ServiceController("JalleRiaService");
            if (service.Status != ServiceControllerStatus.Running) service.Start();
            // Waits at most 100 × 100 ms = 10 s for the lock file.
            for (int i = 0; i < 100 && service.Status != ServiceControllerStatus.Running; i++) Thread.Sleep(100);
            // The pid is taken from the lock file; this throws if the service never wrote it.
            return File.ReadAllText(Lock).Trim();
        }

        private static void StopService()
        {
            var service = new ServiceController("JalleRiaService");
            // Stop throws when nothing holds the lock, so it is only called on a running service.
            if (service.Status == ServiceControllerStatus.Running) service.Stop();
            for (int i = 0; i < 100 && service.Status != ServiceControllerStatus.Stopped; i++) Thread.Sleep(100);
            File.Delete(Lock); // left behind when the service is stopped before it has finished starting
        }

        [Theory]
        [InlineData("it", "Verifica aggiornamenti")]
        [InlineData(null, "Check for updates")]
        [InlineData("de", "")]
        public void TheWindowShowsTheButtonInTheConfiguredLanguage(string lingua, string text)
        {
            // For "de" the test expects an empty button text.
            Assert.Equal(new[] { "JalleRia Cloud Updater|" + text }, RunUpdater(lingua, false));
        }

        [Fact]
        public void WithoutJalleriacloudTheUpdateIsRefusedAfterTheBlogserviceWarningAndNoServiceIsTouched()
        {
            // The pid shows afterwards whether the service was restarted.
            string pid = StartService();
            try
            {
                Assert.Equal(new[] { "JalleRia Cloud Updater|Verifica aggiornamenti",
                    "Vecchio servizio presente|Running", "Aggiornamento impossibile|Running" },
                    RunUpdater("it", true, "blogservice.exe"));
                // The same pid means the updater neither stopped nor restarted the service.
                Assert.Equal(pid, File.ReadAllText(Lock).Trim());
            }
            finally
            {
                StopService();
            }
        }

        [Fact]
        public void TheUpdateRunsWithTheServiceStoppedAndStartsItAgain()
        {
            string pid = StartService();
            try
            {
                Assert.Equal(new[] { "JalleRia Cloud Updater|Verifica aggiornamenti", "Update|Stopped" },
                    RunUpdater("it", true, "jalleriacloud.exe"));
                Assert.Equal(ServiceControllerStatus.Running, new ServiceController("JalleRiaService").Status);
                // A different pid proves the updater started a new service process after the
                // update.
                Assert.NotEqual(pid, File.ReadAllText(Lock).Trim());
            }
            finally
            {
                StopService();
            }
        }

        [Fact]
        public void WhenTheServiceCannotStartTheUpdaterStopsTryingAndAnswersAgain()
        {
            // mono-service passes MONO_OPTIONS to mono, which refuses this one before the service holds its lock.
            Environment.SetEnvironmentVariable("MONO_OPTIONS", "--no-such-option");
            try
            {
                Assert.Equal(new[] { "JalleRia Cloud Updater|Verifica aggiornamenti", "Update|Stopped" },
                    RunUpdater("it", true, "jalleriacloud.exe"));
                // With no lock ever written, the status falls back to Stopped once the failed
                // start has ended.
                Assert.Equal(ServiceControllerStatus.Stopped, new ServiceController("JalleRiaService").Status);
            }
            finally
            {
                // Cleared so that services started by later tests run normally.
                Environment.SetEnvironmentVariable("MONO_OPTIONS", null);
            }
        }

        [Fact]
        public void AnEncryptedConfigurationOpensAgainOnTheNextStart()
        {
            string file = Path.Combine(Dir, "cifrato.xml");
            File.Delete(file);
            new ConfigManager(file, false, true).SalvaConfig("Lingua", "it");
            // A second ConfigManager on the same file must read back what the first saved to disk.
            Assert.Equal("it", new ConfigManager(file, false, true).LeggiValoreConfig("Lingua"));
        }
    }
}
