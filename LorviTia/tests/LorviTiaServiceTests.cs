using System;
using System.ComponentModel;
using System.Configuration.Install;
using System.IO;
using System.Linq;
using System.Reflection;
using System.ServiceProcess;
using System.Timers;
using NLog;
using NLog.Config;
using NLog.Targets;
using Xunit;

namespace LorviTia.Tests
{
    // The service's start, tick and stop, through the service class itself. The interval
    // comes from this project's App.config; the tick's export reads CYNORIXStatExp.xml beside the
    // tests (no jobs, no FTP server), so it only reads and saves that file.
    public class LorviTiaServiceTests
    {
        class Service : global::LorviTia.LorviTia
        {
            public void Start() { OnStart(new string[0]); }
            public void Stop() { OnStop(); }
            public Timer Timer
            {
                get { return (Timer)typeof(global::LorviTia.LorviTia).GetField("_timer", BindingFlags.Instance | BindingFlags.NonPublic).GetValue(this); }
            }
            public void Tick()
            {
                typeof(global::LorviTia.LorviTia).GetMethod("OnTimerElapsed", BindingFlags.Instance | BindingFlags.NonPublic)
                    .Invoke(this, new object[] { null, null });
            }
        }

        static MemoryTarget LogToMemory()
        {
            var target = new MemoryTarget { Layout = "${level}|${message}" };
            var config = new LoggingConfiguration();
            config.AddRuleForAllLevels(target);
            LogManager.Configuration = config;
            return target;
        }

        [Fact]
        public void StartStartsTheTimerEachTickExportsAndRestartsItUntilStop()
        {
            string settings = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CYNORIXStatExp.xml");
            var log = LogToMemory();
            var service = new Service();

            service.Start();
            Assert.Equal(2 * 60000, service.Timer.Interval);
            Assert.True(service.Timer.Enabled);

            File.SetLastWriteTime(settings, new DateTime(2020, 1, 1));
            service.Tick();
            Assert.True(File.GetLastWriteTime(settings) > new DateTime(2020, 1, 1), "the export saved its settings");
            Assert.True(service.Timer.Enabled);
            Assert.DoesNotContain(log.Logs, l => l.StartsWith("Error"));

            // After a stop (as when one comes during an export) the tick leaves the timer stopped.
            service.Stop();
            service.Tick();
            Assert.False(service.Timer.Enabled);
            service.Timer.Dispose();
        }

        // Mono keeps appSettings once read, so this start runs in its own application domain
        // whose config (NoInterval.config beside the tests) has no IntervalInMinutes.
        public class NoIntervalStart : MarshalByRefObject
        {
            public string[] Run()
            {
                var log = LogToMemory();
                var service = new Service();
                try { service.Start(); } catch (ArgumentException) { }
                var result = log.Logs.ToList();
                result.Add("timer " + (service.Timer == null ? "none" : "created"));
                service.Stop();
                return result.ToArray();
            }
        }

        [Fact]
        public void StartWithoutIntervalLogsAndRunsNoTimer()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            var setup = new AppDomainSetup { ApplicationBase = dir, ConfigurationFile = Path.Combine(dir, "NoInterval.config") };
            var domain = AppDomain.CreateDomain("NoInterval", null, setup);
            try
            {
                var start = (NoIntervalStart)domain.CreateInstanceAndUnwrap(typeof(NoIntervalStart).Assembly.FullName, typeof(NoIntervalStart).FullName);
                string[] result = start.Run();

                Assert.Contains(result, l => l.StartsWith("Error|Exception in OnStart."));
                Assert.Equal("timer none", result.Last());
            }
            finally
            {
                AppDomain.Unload(domain);
            }
        }

        // The service installer as installutil finds and creates it: the program's
        // installer class marked RunInstaller(true), made through its public constructor.
        [Fact]
        public void InstallerHoldsTheLocalSystemProcessAndTheAutomaticService()
        {
            Type type = typeof(global::LorviTia.LorviTia).Assembly.GetTypes()
                .Single(t => t.GetCustomAttributes(typeof(RunInstallerAttribute), false).Cast<RunInstallerAttribute>().Any(a => a.RunInstaller));
            var installer = (Installer)Activator.CreateInstance(type);

            Assert.Equal(ServiceAccount.LocalSystem, installer.Installers.OfType<ServiceProcessInstaller>().Single().Account);
            var service = installer.Installers.OfType<ServiceInstaller>().Single();
            Assert.Equal("CYNORIX Statistikexport", service.ServiceName);
            Assert.Equal(ServiceStartMode.Automatic, service.StartType);
        }
    }
}
