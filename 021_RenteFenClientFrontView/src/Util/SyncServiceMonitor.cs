/*
 * Watches the Windows service named by ClientComponentServiceName and reports its state through
 * DomainEvents. A singleton timer checks 3 seconds after first use and every 20 seconds after
 * that. When AppContext.CanStartService is false, a stopped service is only waited on, then
 * reported as started or stopped. When it is true, the monitor waits, then tries to start the
 * service itself and reports either success or a start timeout.
 */
using System;
using System.ServiceProcess;
using System.Threading;
using NLog;
using RenteFen.Client.FrontView.Events;

namespace RenteFen.Client.FrontView.Util
{
    internal class SyncServiceMonitor
    {
        private readonly Timer _timer;
        private readonly Logger _log;
        private const string ClientComponentServiceName = "RenmeNiaXE";

        private SyncServiceMonitor()
        {
            _timer = new Timer( CheckService, null, TimeSpan.FromSeconds(3), TimeSpan.FromSeconds(20) );
            _log = LogManager.GetLogger("SyncServiceMonitor");
        }

        private static readonly Lazy<SyncServiceMonitor> _instance 
            = new Lazy<SyncServiceMonitor>(Initialize);

        public static SyncServiceMonitor GetInstance()
        {
            return _instance.Value;
        }

        private static SyncServiceMonitor Initialize()
        {
            return new SyncServiceMonitor();
        }

        /// <summary>
        /// Turns the timeout exception into false so callers can branch on the result. Other
        /// exceptions still propagate to CheckService's catch.
        /// </summary>
        private bool WaitForServiceStatus(ServiceController svcCtrl, ServiceControllerStatus status, TimeSpan timeout)
        {
            try
            {
                svcCtrl.WaitForStatus(status, timeout);
                return true;
            }
            catch(System.ServiceProcess.TimeoutException)
            {
                return false;
            }
        }

        private void CheckService( object state )
        {
            try 
            { 
                var svcCtrl = new ServiceController( ClientComponentServiceName );
                // Without permission to start the service, wait up to a minute. Reaching Running
                // raises the started event; otherwise the stopped event is raised.
                if ( !AppContext.CanStartService && svcCtrl.Status == ServiceControllerStatus.Stopped)
                {
                    if (WaitForServiceStatus(svcCtrl, ServiceControllerStatus.Running, TimeSpan.FromMinutes(1)))
                    {
                        DomainEvents.RaiseEvent(new LeapSyncServiceStartedEvent());
                    }
                    else
                    {
                        DomainEvents.RaiseEvent(new LeapSyncServiceStoppedEvent());
                    }
                }

                // This branch and the one above test opposite values of CanStartService, so only
                // one of them runs per tick.
                if ( svcCtrl.Status == ServiceControllerStatus.Stopped
                    && AppContext.CanStartService )
                {
                    // Give the service a minute to come up on its own before starting it; if it
                    // does, no event is raised.
                    if (WaitForServiceStatus(svcCtrl, ServiceControllerStatus.Running, TimeSpan.FromMinutes(1)))
                    {
                        return;
                    }

                    // ServiceController caches Status until it is refreshed. Rereading it avoids
                    // starting a service that has left the Stopped state in the meantime.
                    svcCtrl.Refresh();
                    if (svcCtrl.Status == ServiceControllerStatus.Stopped)
                    {
                        TryRestartSyncService(svcCtrl);
                    }
                }
            }
            catch( Exception err )
            {
                _log.Error(err);
            }
        }

        private void TryRestartSyncService( ServiceController svcCtrl )
        {
            const int MAX_ATTEMPT = 3;
            int attempt = 0;

            System.ServiceProcess.TimeoutException lastError = null;
            // Up to three attempts. An attempt in which the status is no longer Stopped uses up a
            // try without starting anything.
            while( attempt < MAX_ATTEMPT )
            {
                try
                {
                    attempt++;
                    if (svcCtrl.Status == ServiceControllerStatus.Stopped)
                    {
                        svcCtrl.Start();
                        // Each attempt waits up to two minutes, so three timed-out attempts take
                        // about six minutes.
                        svcCtrl.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromMinutes(2));
                        DomainEvents.RaiseEvent(new LeapSyncServiceStartedEvent());
                        return;
                    }
                }
                catch (System.ServiceProcess.TimeoutException err)
                {
                    lastError = err;
                }
                catch (Exception err)
                {
                    _log.Error(err);
                }
            }
            
            // Raised only if at least one attempt timed out; when every attempt fails with some
            // other exception, the failures are only logged. Example: timeout, timeout, then an
            // access error still raises the event.
            if ( lastError != null )
            {
                DomainEvents.RaiseEvent(new LeapSyncServiceFailedToStartEvent("start service timed out."));
            }
        }
    }
}
