// Stand-in for the log server behind the project's LogService.ILogService contract, which can't
// be had: a WCF service (BasicHttpBinding) that records each call it gets, appending a line to a
// file and printing it, and answers True. Runs until it is ended (Ctrl+C or kill).
using System;
using System.Configuration;
using System.IO;
using System.ServiceModel;
using System.Threading;
using LorviTia.BL.LogService;

namespace LogServer
{
    public class LogRecorder : ILogService
    {
        private static readonly object fileLock = new object();

        public bool Log(string password, string customerNumber, int clientNumber, string versionNumber, ServiceType serviceType, string message)
        {
            string line = string.Format("{0:yyyy-MM-dd HH:mm:ss}\tcustomer {1}\tclient {2}\tversion {3}\t{4}\t{5}",
                DateTime.Now, customerNumber, clientNumber, versionNumber, serviceType, message);
            lock (fileLock)
            {
                File.AppendAllText(Program.LogFile, line + Environment.NewLine);
            }
            Console.WriteLine(line);
            return true;
        }
    }

    public static class Program
    {
        public static string LogFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ConfigurationManager.AppSettings["LogFile"]);

        public static void Main()
        {
            string address = ConfigurationManager.AppSettings["Address"];
            using (var host = new ServiceHost(typeof(LogRecorder), new Uri(address)))
            {
                host.AddServiceEndpoint(typeof(ILogService), new BasicHttpBinding(), "");
                host.Open();
                Console.WriteLine("Log service listening at " + address + ", recording to " + LogFile);
                Thread.Sleep(Timeout.Infinite);
            }
        }
    }
}
