/*
 * Runs a statistics export as a Windows service on a repeating timer. OnStart reads the interval
 * from app settings and starts a timer. Each tick stops the timer, runs StatistikExport.Exportera
 * with the assembly version and the mode "normal", then restarts the timer unless OnStop has set
 * the stop flag. The wait is therefore counted from the end of one export to the next tick. Main
 * hands a single instance to the service control manager.
 */
using System;
using System.Configuration;
using System.Configuration.Install;
using System.ComponentModel;
using System.Diagnostics;
using System.Reflection;
using System.ServiceProcess;
using System.Timers;
using NLog;
using System.IO;

using LorviTia.BL;

namespace LorviTia
{
    public class LorviTia : ServiceBase
    {

        Logger _logger;
        Timer _timer;
        /// <summary>
        /// Set by OnStop and read in the timer handler's finally block, so a tick that is still
        /// running when the service stops leaves the timer stopped.
        /// </summary>
        bool _stopRequested;
        private IContainer components;

        public LorviTia()
        {
            // Create logger
            _logger = LogManager.GetCurrentClassLogger();

            // This call is required by the Windows Form Designer.
            InitializeComponent();
        }

        protected override void OnStart(string[] args)
        {
            try
            {
                // A missing setting converts to 0, which the Timer constructor rejects, and
                // non-numeric text throws; either way the catch below fails the start.
                int lngInterval = Convert.ToInt32(ConfigurationManager.AppSettings["IntervalInMinutes"]);
                // For example, 15 minutes gives 900000 ms; checked makes 35792 minutes or more
                // throw instead of wrapping to a wrong interval.
                int lngIntervalInMilliseconds = checked(lngInterval * 60000);

                _logger.Trace($"IntervalInMinutes={lngInterval}, IntervalInMilliseconds={lngIntervalInMilliseconds}");

                _stopRequested = false;
                _timer = new Timer(lngIntervalInMilliseconds);
                _timer.Elapsed += OnTimerElapsed;
                _timer.Start();
            }
            catch (Exception ex)
            {
                // Logged, then thrown on, so the service manager sees the start fail.
                _logger.ErrorException("Exception in OnStart.", ex);
                throw;
            }
        }

        private void OnTimerElapsed(object sender, ElapsedEventArgs e)
        {
            try
            {
                // Stoppa timer
                _logger.Trace("OnTimerElapsed event occurred, stopping timer.");
                // Stopped first so that no further ticks fire while a long export runs.
                _timer.Stop();

                string strVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();

                var proc = new StatistikExport();
                proc.Exportera(strVersion, "normal");
            }
            catch (Exception ex)
            {
                _logger.ErrorException("Exception in OnTimerElapsed.", ex);
            }
            finally
            {
                // Restart only when OnStop has not run meanwhile, otherwise a stop during an
                // export would revive the schedule. A failed export is retried on the next tick.
                if (!_stopRequested)
                {
                    _logger.Trace("Starting timer.");
                    _timer.Start();
                }
            }
        }

        protected override void OnStop()
        {
            _logger.Trace("Service stop requested.");
            // Set before the timer is stopped, so a handler that finishes afterwards sees it and
            // does not restart the timer.
            _stopRequested = true;

            if (_timer != null)
            {
                _timer.Stop();
            }
        }

        private object InställningarFilnamn()
        {
            return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CYNORIXStatExp.xml");
        }

        //Service overrides Dispose to clean up the component list.
        [DebuggerNonUserCode]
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

        [MTAThread]
        [DebuggerNonUserCode]
        public static void Main()
        {
            ServiceBase.Run(new ServiceBase[] { new LorviTia() });
        }

        [DebuggerStepThrough]
        private void InitializeComponent()
        {
            this.ServiceName = "LorviTia";
        }
    }
}
