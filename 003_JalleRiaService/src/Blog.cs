/*
 * Runs as a Windows service that, when config.xml sits beside the executable, checks at once and
 * then on a timer whether jalleriacloud and, when enabled, BusinessSysLog are running, and
 * launches any that are not. OnStart runs one check directly, then a System.Timers.Timer calls
 * OnTimedEvent every TempoCiclo minutes. OnTimedEvent wraps AvviaProcessi, which asks
 * ControllaAltreIstanze before each Process.Start. Settings and the log writer come from Globals,
 * and a failed check is logged to reg.log rather than thrown.
 */
using System;
using System.Diagnostics;
using System.ServiceProcess;
using Microsoft.VisualBasic;

namespace JalleRiaService
{
    [Microsoft.VisualBasic.CompilerServices.DesignerGenerated()]
    public class Blog : ServiceBase
    {
        private System.ComponentModel.IContainer components;

        public static string FileConfigurazione = My.MyProject.Application.Info.DirectoryPath + @"\config.xml";

        public Blog()
        {

            //This call is required by the Component Designer.
            InitializeComponent();

        }
        //Service overides dispose to run clean-up code.
        [System.Diagnostics.DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && components != null)
                {
                    components.Dispose();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }
        //NOTE: The following procedure is required by the Component Designer
        //It can be modified using the Component Designer.  Do not modify it
        //using the code editor.

        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            //
            //Blog
            //
            this.ServiceName = "BlogService";
        }
        protected override void OnStart(string[] args)
        {
            try
            {
                // Without the config file no check or timer is set up; the service still reports
                // as started and only logs that the file is missing.
                if (System.IO.File.Exists(FileConfigurazione))
                {
                    // The first cycle logs its failure like the timer's do, so the timer still starts.
                    OnTimedEvent(this, null);
                    var TimerCicli = new System.Timers.Timer();
                    // TempoCiclo is in minutes and Interval in milliseconds, so the default 15
                    // gives 15 * 60000 = 900000 ms; a value of zero or less makes the setter
                    // throw, which the catch below logs and rethrows.
                    TimerCicli.Interval = Globals.TempoCiclo * 60000;
                    TimerCicli.Enabled = true;
                    TimerCicli.Elapsed += new System.Timers.ElapsedEventHandler(OnTimedEvent);
                    TimerCicli.Start();
                    GC.KeepAlive(TimerCicli);
                }
                else
                {

                    Globals.ScriviTxt("Configurazione mancante");
                }
            }
            catch (Exception ex)
            {
                Globals.ScriviTxt(ex.Message);
                // Rethrowing lets the service controller see the start as failed once the message
                // is logged.
                throw;
            }
        }


        private static void AvviaProcessi()
        {
            string exe_blog = System.IO.Path.Combine(My.MyProject.Application.Info.DirectoryPath, "jalleriacloud.exe");
            string exe_syslog = System.IO.Path.Combine(My.MyProject.Application.Info.DirectoryPath, "BusinessSysLog.exe");

            // The check is by process name only, so any running process called jalleriacloud,
            // started from any folder, counts as already running.
            if (!ControllaAltreIstanze("jalleriacloud"))
            {
                System.Diagnostics.Process.Start(exe_blog);
                Globals.ScriviTxt("Eseguibile JalleRiaCloud avviato");
            }
            // The single & evaluates both sides, so ServerSysLog is read from the configuration on
            // every cycle even when the executable is absent.
            if (System.IO.File.Exists(exe_syslog) & Globals.ServerSysLog == true)
                if (!ControllaAltreIstanze("businesssyslog"))
                {
                    System.Diagnostics.Process.Start(exe_syslog);
                    Globals.ScriviTxt("Eseguibile BusinessSysLog avviato");
                }
        }

        private static void OnTimedEvent(object source, System.Timers.ElapsedEventArgs e)
        {
            try
            {
                AvviaProcessi();
            }
            catch (Exception ex)
            {
                // Swallowing here keeps one failed cycle, such as a missing jalleriacloud.exe,
                // from reaching the timer, so later ticks still run.
                Globals.ScriviTxt(ex.Message);
            }

        }


        protected override void OnStop()
        {
        }

        private static bool ControllaAltreIstanze(string nomeProcesso)
        {
            // Lower-casing and dropping any extension lets callers pass either "Name" or
            // "name.exe".
            string exeName = System.IO.Path.GetFileNameWithoutExtension(Strings.LCase(nomeProcesso));
            System.Diagnostics.Process[] pname = System.Diagnostics.Process.GetProcessesByName(Strings.LCase(exeName));

            return pname.Length > 0;
        }

        //The main entry point for the process
        [MTAThread()]
        [DebuggerNonUserCode()]
        public static void Main()
        {
            ServiceBase[] ServicesToRun;

            ServicesToRun = new ServiceBase[] { new Blog() };

            ServiceBase.Run(ServicesToRun);
        }
    }
}
