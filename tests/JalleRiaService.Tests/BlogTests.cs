/*
 * Tests Blog's start-up and its installer. The static constructor writes config.xml beside the
 * assembly and runs Globals' type initializer so that Globals reads that file. Each start test
 * empties reg.log and calls OnStart through a subclass. It then finds the programs OnStart
 * launched among this process's children in /proc and kills them before asserting, so a failed
 * check leaves nothing running. It then reads the log.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Configuration.Install;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.ServiceProcess;
using Xunit;

namespace JalleRiaService.Tests
{
    // One class, so that its tests run one after the other on the one config.xml that Globals
    // reads when its type is first used.
    public class BlogTests
    {
        /// <summary>
        /// Dir is the folder of the assembly that holds Blog, so config.xml and reg.log are the
        /// files that Blog and Globals use there.
        /// </summary>
        static readonly string Dir = Path.GetDirectoryName(typeof(Blog).Assembly.Location);
        static readonly string Config = Path.Combine(Dir, "config.xml");
        static readonly string Log = Path.Combine(Dir, "reg.log");

        static BlogTests()
        {
            // The file sets ServerSysLog and has no TempoCiclo, so the TempoCiclo test reads its
            // default of 15.
            File.WriteAllText(Config, "<?xml version=\"1.0\" encoding=\"utf-8\"?>\n" +
                "<configuration><ServerSysLog valore=\"True\" /></configuration>");
            // This must come after the write, or Globals could first be touched while an older or
            // missing config.xml is in place.
            RuntimeHelpers.RunClassConstructor(typeof(Globals).TypeHandle);
        }

        // OnStart as mono-service calls it.
        private class Service : Blog
        {
            /// <summary>
            /// OnStart is protected, so only a subclass can call it; it gets an empty argument
            /// array.
            /// </summary>
            public void Start() { OnStart(new string[0]); }
        }

        // The programs this test process started: its children whose command line names exe.
        private static List<Process> Started(string exe)
        {
            // The newlines anchor the match to the whole PPid line: with pid 12, "\nPPid:\t12\n"
            // does not match a child of 123.
            string parent = "\nPPid:\t" + Process.GetCurrentProcess().Id + "\n";
            return Process.GetProcesses().Where(p =>
            {
                // A process that exits between the listing and the read has no /proc entry left
                // and is skipped through the IOException.
                try
                {
                    return File.ReadAllText("/proc/" + p.Id + "/status").Contains(parent)
                        && File.ReadAllText("/proc/" + p.Id + "/cmdline").Contains(exe);
                }
                catch (IOException) { return false; }
            }).ToList();
        }

        private static void End(List<Process> started)
        {
            foreach (var p in started)
            {
                // Waiting for the exit keeps a dying child from being counted by the next test; a
                // process that has already ended throws InvalidOperationException, which is
                // ignored.
                try { p.Kill(); p.WaitForExit(); } catch (InvalidOperationException) { }
            }
        }

        [Fact]
        public void OnStartWithConfigStartsTheCloudClientAndBusinessSysLogAndLogsEachStart()
        {
            File.Delete(Log);
            new Service().Start();
            // The children are gathered and ended before any assertion, so a failing check does
            // not leave them running.
            var cloud = Started("jalleriacloud.exe");
            End(cloud);
            End(Started("BusinessSysLog.exe"));

            // Exactly one cloud client, so OnStart did not start it twice.
            Assert.Single(cloud);
            string log = File.ReadAllText(Log);
            Assert.Contains(" - Eseguibile JalleRiaCloud avviato", log);
            Assert.Contains(" - Eseguibile BusinessSysLog avviato", log);
        }

        [Fact]
        public void OnStartWithoutConfigLogsThatTheConfigurationIsMissingAndStartsNothing()
        {
            File.Delete(Log);
            // The finally deletes any config.xml written during OnStart, because File.Move fails
            // on an existing target. It then restores the original so later tests still find it.
            File.Move(Config, Config + ".keep");
            try { new Service().Start(); }
            finally { File.Delete(Config); File.Move(Config + ".keep", Config); }

            // ".exe" matches any child program, so OnStart must have started none at all.
            Assert.Empty(Started(".exe"));
            // EndsWith checks that this message is the last line written, so nothing was logged
            // after it.
            Assert.EndsWith(" - Configurazione mancante" + Environment.NewLine, File.ReadAllText(Log));
        }

        [Fact]
        public void TempoCicloIsFifteenMinutesWhenMissingAndASetValueIsWrittenBackToConfig()
        {
            Assert.Equal(15, Globals.TempoCiclo);
            Globals.TempoCiclo = 7;
            Assert.Equal(7, Globals.TempoCiclo);
            // The setter also writes the value back into config.xml, not only into memory.
            Assert.Contains("<TempoCiclo valore=\"7\" />", File.ReadAllText(Config));
        }

        [Fact]
        public void TheInstallToolFindsProjectInstallerAndItInstallsJalleRiaServiceAsLocalSystemAutomatic()
        {
            // As the install tool walks the assembly: public installers marked RunInstaller(true).
            var found = typeof(Blog).Assembly.GetExportedTypes().Where(t => typeof(Installer).IsAssignableFrom(t)
                && TypeDescriptor.GetAttributes(t).Contains(new RunInstallerAttribute(true))).ToList();
            // Assert.Single fails unless exactly one exported installer carries
            // RunInstaller(true); its constructor fills Installers.
            var installers = ((Installer)Activator.CreateInstance(Assert.Single(found))).Installers;

            Assert.Equal(ServiceAccount.LocalSystem, installers.OfType<ServiceProcessInstaller>().Single().Account);
            var service = installers.OfType<ServiceInstaller>().Single();
            Assert.Equal("JalleRiaService", service.ServiceName);
            Assert.Equal(ServiceStartMode.Automatic, service.StartType);
        }
    }
}
