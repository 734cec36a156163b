/*
 * Hosts a Windows service. Main configures log4net with a log path read from the registry, sets
 * the service's recovery action and delayed auto-start through RegistryHelper, and hands a
 * SyncService to the Service Control Manager. OnStart runs StartService on a task. StartService
 * installs a context, creates the sync agent, sends a queue-clearing IPC message, and starts both
 * the agent and a communicator resolved from the object builder. Pause, shutdown and stop halt
 * both objects on background tasks with bounded waits, and continue restarts them.
 */
using System;
using System.IO;
using System.ServiceProcess;
using System.Threading;
using System.Threading.Tasks;
using log4net;
using log4net.Config;
using BrataNia.Client.Sync;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Helper;
using BrataNia.Client.Sync.Runtime;
using RenteFen.Client.IPC.Message;
using System.Diagnostics;
using System.Reflection;
using BrataNia.Contracts.ServiceContracts;

namespace BrataNia.SyncClient
{
    internal static class Program
    {
        private static void Main()
        {
            // Logging is set up first so that the registry calls and the service code after it can
            // log.
            InitLog();

            LogManager.GetLogger("TorriRa").Info("TorriRa started.");

            RegistryHelper.ConfigureRecoveryAction("TorriRa");
            RegistryHelper.SetDelayedAutoStart("TorriRa");
            
            var servicesToRun = new ServiceBase[] {
                new SyncService()
            };
            // ServiceBase.Run blocks until the hosted services have stopped.
            ServiceBase.Run(servicesToRun);
        }

        private static void InitLog()
        {
            // If no client data path is registered, the empty string makes Path.Combine return
            // just "nc.log", which is a relative path.
            var txt = RegistryHelper.ReadClientDataPath() ?? string.Empty;
            // The property must be set before XmlConfigurator.Configure reads the configuration
            // that uses it.
            GlobalContext.Properties["LogFullPathAndFilename"] = Path.Combine(txt, "nc.log");
            XmlConfigurator.Configure();
        }
    }

    class SyncService : ServiceBase, IServiceControl
    {
        /// <summary>
        /// Assigned only in InitializeAgent, so it stays null until StartService reaches that step.
        /// </summary>
        private IDataSyncAgent _agent;
        private INordeDorCommunicator _nordeDorCommunicator;
        private readonly ILog _log;
        /// <summary>
        /// Null unless designer components are added, which is why Dispose checks it.
        /// </summary>
        private System.ComponentModel.IContainer components;

        public SyncService()
        {
            // Initialize the Component Designer generated code
            InitializeComponent();

            _log = LogManager.GetLogger("SyncService");
        }

        /// <summary>
        /// The steps run in a fixed order: context, agent, clear message, agent start, then
        /// communicator. An exception stops the remaining steps and is only logged, so the service
        /// still counts as started.
        /// </summary>
        public void StartService()
        {
            try
            {
                InitializeContext();

                InitializeAgent();
                // The message is sent on a task that nothing waits for, so it may run before or
                // after _agent.Start.
                SendClearMessage();
                _agent.Start();

                _nordeDorCommunicator =
                    ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();
                _nordeDorCommunicator.Start();
                _log.Debug("in start service current domain : "+ AppDomain.CurrentDomain.Id);
                _log.Info("bratania sync service started.");
                _log.Info("current contract version " + Assembly.GetAssembly(typeof(ISyncMessageService)).GetName().Version);
                _log.Info("current service version "+ FileVersionInfo.GetVersionInfo(Assembly.GetExecutingAssembly().Location).FileVersion);
            }
            catch (Exception exception)
            {
                _log.Error(exception);
            }
        }

        private void SendClearMessage()
        {
            // Nothing observes this task, so its exceptions are logged inside it.
            Task.Factory.StartNew(() =>
            {
                try
                {
                    var instance = IpcMessageChannel.GetInstance();
                    var ipcMessage = new IpcMessage(IpcMessageType.ClearMessageQueue, new ClearMessageQueueMessage());
                    instance.Send(ipcMessage);

                }
                catch (Exception ex)
                {
                    _log.Error(ex);
                }
            });
        }

        public void StopService()
        {
            // This assumes StartService has already run; if _agent or _nordeDorCommunicator is
            // null, these calls throw, unlike the null-conditional calls in the control handlers.
            _log.Info(_agent.GetType());
            _agent.Stop();
            _nordeDorCommunicator.Stop();
        }

        protected override void OnStart(string[] args)
        {
            try
            {
                // Wait returns false after 15 seconds without cancelling the task, so StartService
                // may keep running after OnStart has returned.
                Task.Factory.StartNew(StartService).Wait(TimeSpan.FromSeconds(15));
            }
            catch (AggregateException exception)
            {
                _log.Error(exception);
            }
        }

        protected override void OnShutdown()
        {
            _log.Info("calling agent's shutdown()");

            try
            {
                // Stopping gets at most 2 seconds, followed by a fixed 2-second sleep before the
                // base call.
                Task.Factory.StartNew(() =>
                {
                    _agent?.Stop();
                    _nordeDorCommunicator?.Stop();
                }).Wait(TimeSpan.FromSeconds(2));

                Thread.Sleep(2000);

            }
            catch (AggregateException exception)
            {
                _log.Error(exception);
            }

            base.OnShutdown();
            _log.Info("bratania sync service has shutdown.");
        }

        protected override void OnContinue()
        {
            _log.Info("received Continue from SCM");

            try
            {
                // These calls have no null checks. Any exception, including one from a null field,
                // is caught and logged, and base.OnContinue still runs.
                _agent.Start();
                _nordeDorCommunicator.Start();
            }
            catch (Exception exception)
            {
                _log.Error(exception);
            }

            base.OnContinue();
            _log.Info("bratania sync service on continue.");
        }

        protected override void OnPause()
        {

            try
            {
                _log.Info("received Pause from SCM");

                // Stopping gets up to 15 seconds before the pause is reported.
                Task.Factory.StartNew(() =>
                {
                    _agent?.Stop();
                    _nordeDorCommunicator?.Stop();
                }).Wait(TimeSpan.FromSeconds(15));
            }
            catch (AggregateException exception)
            {
                _log.Error(exception);
            }


            base.OnPause();
            _log.Info("bratania sync service paused.");
        }

        protected override void OnSessionChange(SessionChangeDescription changeDescription)
        {
            base.OnSessionChange(changeDescription);

            _log.Info(string.Format("Session {0} changed due to {1}", changeDescription.SessionId,
                changeDescription.Reason));
        }

        protected override void OnStop()
        {
            _log.Info("calling agent's stop()");

            try
            {
                // Wait(3000) is in milliseconds, so the stop calls get 3 seconds. If they are
                // still running after that, they continue in the background.
                Task.Factory.StartNew(() =>
                {
                    _agent?.Stop();
                    _nordeDorCommunicator?.Stop();
             
                }).Wait(3000);

                // The extra 10 seconds are requested from the SCM before the 10-second sleep that
                // follows.
                RequestAdditionalTime(10000);

                Thread.Sleep(10000);

            }
            catch (AggregateException exception)
            {
                _log.Info(exception);
            }

            _log.Info("bratania sync service stopped.");
        }

        private void InitializeContext()
        {
            _log.Info("initialize context");
            // The context is installed before InitializeAgent creates DataSyncAgent.
            ContextManager.CurrentContext = new MyContext();
            _log.Info(ContextManager.CurrentContext);
        }

        private void InitializeAgent()
        {
            // The handler is subscribed before the agent is created, so it is in place for events
            // raised after this point.
            DomainEvents.Subscribe<ChannelSubscribedEvent>(OnChannelSubscribed);
            _agent = new DataSyncAgent();
            _log.Info("bratania sync service stareted.");
        }

        private void OnChannelSubscribed(ChannelSubscribedEvent e)
        {
            _log.Info("Subscribed " + e.Channel + " Session ID: " + e.SessionId);
        }

        #region Component Designer generated code
        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }

            base.Dispose(disposing);
        }

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            CanShutdown = true;
            ServiceName = "SyncService";
        }

        #endregion
    }

    /// <summary>
    /// Exposes the start and stop logic as plain methods that can be called without going through
    /// the SCM callbacks.
    /// </summary>
    public interface IServiceControl
    {
        void StartService();
        void StopService();
    }
}
