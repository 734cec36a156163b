/*
 * Holds the single current sync state and moves it between initial, online, offline,
 * auth-required, license-expired, instance-retired and instance-deleted states in response to
 * domain events subscribed in the constructor. Each transition disposes the old state, creates the
 * new one and passes it to the data sync agent under one static lock. GetCurrentState creates a
 * starting state lazily from network availability and the last login. Handlers also notify the
 * tray over the IPC channel, save the session and switch the current context on reconfig, and
 * launch an external updater after license renewal or an instance change.
 */
using System;
using System.Diagnostics;
using System.IO;
using log4net;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Events;
using BrataNia.Client.Sync.Helper;
using RenteFen.Client.Common.Session;
using BrataNia.Client.Sync.Messaging;
using System.Threading;
using RenteFen.Client.IPC.Message;
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.LeapMessages;
using BrataNia.Client.Sync.Repositories;
namespace BrataNia.Client.Sync.State
{
    class SyncStateManager : ISyncStateManager
    {
        /// <summary>
        /// Null until first read; GetCurrentState fills it, and only the
        /// DisposeCurrentStateAndCreate methods replace it.
        /// </summary>
        private SyncState _currentState;
        private readonly IDataSyncAgent _agent;
        private readonly INetworkManager _netManager;
        private readonly ISessionTracker _sessionTracker;
        private readonly IContextFactory _contextFactory;
        private readonly IIpcMessageChannel _ipcChannel;
        private readonly INordeDorCommunicator _nordeDorCommunicator;
        private readonly IInstanceRepository _instanceRepository;
        /// <summary>
        /// Static, so every SyncStateManager in the process shares one lock around _currentState.
        /// </summary>
        private static readonly object syncRoot = new object();

        private readonly ILog _log;

        public SyncStateManager() :
            this(null, null, null, null, null, null, null)
        {

        }

        public SyncStateManager(IDataSyncAgent agent, INetworkManager netManager, ISessionTracker sessionTracker, IContextFactory contextFactory, IIpcMessageChannel ipcChannel, INordeDorCommunicator nordeDorCommunicator, IInstanceRepository instanceRepository)
        {
            // The agent has no default; every transition method calls it, so a null agent makes
            // any transition throw a NullReferenceException.
            _agent = agent;
            _netManager = netManager ?? new NetworkManager();
            _sessionTracker = sessionTracker ?? new SessionTracker(RegistryHelper.ReadClientDataPath());
            _contextFactory = contextFactory ?? new MyContextFactory();
            _ipcChannel = ipcChannel ?? IpcMessageChannel.GetInstance();
            _nordeDorCommunicator = nordeDorCommunicator ??
                                       ObjectBuilderFactory.Instance().GetBuilder().Get<INordeDorCommunicator>();

            _instanceRepository = instanceRepository ??
                                       ObjectBuilderFactory.Instance().GetBuilder().Get<IInstanceRepository>();
            DomainEvents.Subscribe<NetworkAvailableEvent>(WhenOnline);
            DomainEvents.Subscribe<NetworkUnavailableEvent>(WhenOffline);
            DomainEvents.Subscribe<InstanceRetiredEvent>(WhenInstanceRetired);
            DomainEvents.Subscribe<InstanceDeletedEvent>(WhenInstanceDeleted);
            DomainEvents.Subscribe<ReconfigEvent>(WhenReconfig);
            DomainEvents.Subscribe<LicenseExpiredEvent>(WhenLicenseExpired);
            DomainEvents.Subscribe<LicenseRenewedEvent>(WhenLicenseRenewed);
            DomainEvents.Subscribe<TokenRefreshErrorEvent>(WhenTokenRefreshError);
            _log = LogManager.GetLogger("SyncStateManager");

        }

        private void WhenLicenseRenewed(LicenseRenewedEvent e)
        {
            _log.Debug("SyncStateManager received license renewed event");
            // Only a manager already in LicenseExpiredState restarts the service; a renewal in any
            // other state is ignored, and this manager's state is not changed here.
            if (GetCurrentState() is LicenseExpiredState)
            {
                //do force sync
                _log.Debug("sync service is restarting...");
                RestartService();
            }
        }

        private void WhenLicenseExpired(LicenseExpiredEvent e)
        {
            _log.Debug("SyncStateManager received license expired event");
            // Repeated expiry events keep the existing LicenseExpiredState rather than disposing
            // and recreating it.
            if (!(GetCurrentState() is LicenseExpiredState))
                DisposeCurrentStateAndCreateLicenseExpiredState();
        }

        /// <summary>
        /// IPC send failures are logged and swallowed, as in the two senders below, so a state
        /// change does not fail because a notification could not be sent.
        /// </summary>
        private void SendOfflineNotification()
        {
            try
            {
                IpcMessage msgObj = new IpcMessage(IpcMessageType.OfflineStatus, new OfflineStatusMessage());
                _ipcChannel.Send(msgObj);
            }
            catch (Exception e)
            {
                _log.Error(e);
            }
        }

        private void SendOnlineNotification()
        {
            try
            {
                IpcMessage msgObj = new IpcMessage(IpcMessageType.OnlineStatus, new OnlineStatusMessage());
                _ipcChannel.Send(msgObj);
            }
            catch (Exception e)
            {
                _log.Error(e);
            }
        }

        private void SendInstanceChangedNotification(Guid? oldInstance, Guid? newInstance)
        {
            try
            {
                _ipcChannel.Send(new IpcMessage(IpcMessageType.InstanceChanged, new InstanceChangedMessage { OldInstance = oldInstance, NewInstance = newInstance }));
            }
            catch (Exception e)
            {
                _log.Error(e);
            }
        }

        /// <summary>
        /// Blocks the calling thread, checking every 10 seconds, until the network is available,
        /// and only then enqueues the refresh-token request; enqueue failures are logged, not
        /// rethrown.
        /// </summary>
        private void SendRefreshTokenRequest()
        {
            while (!_netManager.IsNetworkAvailable())
                Thread.Sleep(10000);
            try
            {
                _nordeDorCommunicator.Enqueue(new RefreshTokenRequest { Action = LeapMessages.Action.RequestRefreshToken });
            }
            catch (Exception e)
            {
                _log.Error(e);
            }
        }

        private void WhenOnline(NetworkAvailableEvent e)
        {
            _log.Debug("SyncStateManager received network available event");
            //send to tray to update icon to show online
            SendOnlineNotification();
            // From InitialOfflineState it goes to InitialState; from Offline, InstanceDeleted or
            // InstanceRetired it goes to Online, which starts polling. Any other state is kept,
            // though the online notification is still sent.
            SyncState state = GetCurrentState();
            if (state is InitialOfflineState)
            {
                DisposeCurrentStateAndCreateInitialOnlineState();
            }
            else if (state is OfflineState || state is InstanceDeletedState || state is InstanceRetiredState)
            {
                DisposeCurrentStateAndCreateOnlineState();
            }
        }

        private void WhenOffline(NetworkUnavailableEvent e)
        {
            SyncState state = GetCurrentState();
            _log.Debug("SyncStateManager received network unavailable event");
            _log.Debug("CURRENT_STATE : " + state);

            //send to tray to update icon to show offline
            SendOfflineNotification();
            // Online, InstanceDeleted and InstanceRetired become Offline, and InitialState becomes
            // InitialOffline. Other states, such as AuthRequired or LicenseExpired, stay as they
            // are.
            if (state is OnlineState || state is InstanceDeletedState || state is InstanceRetiredState)
            {
                DisposeCurrentStateAndCreateOfflineState();
            }
            else if (state is InitialState)
            {
                DisposeCurrentStateAndCreateInitialOfflineState();
            }
        }

        private void WhenInstanceRetired(InstanceRetiredEvent e)
        {
            _log.Debug("SyncStateManager received instance retired event");
            DisposeCurrentStateAndCreateInstanceRetiredState();
        }

        private void WhenInstanceDeleted(InstanceDeletedEvent e)
        {
            _log.Debug("SyncStateManager received instance deleted event");
            // The state is switched before the instance's local records are deleted, so the old
            // state is disposed before the deletion runs.
            DisposeCurrentStateAndCreateInstanceDeletedState();
            _instanceRepository.DeleteInstance(e.InstanceId); //remove the instance from local database
        }

        private void WhenReconfig(ReconfigEvent e)
        {
            _log.Debug("inside SyncStateManager handling reconfig...");
            var oldSession = _sessionTracker.GetSession();
            // A new instance means either no saved session or a saved session for a different
            // instance id; the comparison uses the session read before it is overwritten below.
            bool isNewInstance = (oldSession == null || oldSession.InstanceId != e.Request.InstanceId);

            RenteFen.Client.Common.Models.LogOnSession session = new RenteFen.Client.Common.Models.LogOnSession
             {
                 FirmId = e.Request.FirmId,
                 UserId = e.Request.UserId,
                 InstanceId = e.Request.InstanceId,
                 UserDataPath = e.Request.UserDataPath,
                 SessionStartTime = DateTime.Now,
                 Pname = e.Request.Pname,
                 Pid = e.Request.Pid
             };

            // The session must be saved before the context factory runs below, since the new
            // context is built from the session tracker.
            _sessionTracker.SaveSession(session); //update the session
            //update the SyncState reference to reflect the new context.
            SyncState curState = GetCurrentState();
            _log.Info("SyncState before reconfig : " + curState);
            // curState keeps the state read before this switch. For example, a new instance while
            // online replaces OnlineState with InitialState here. The checks below still test the
            // old OnlineState, which matches neither list, so the manager stays in InitialState
            // until the restart at the end.
            if (isNewInstance)
            {
                //previous instance was online, we need to revert back to initial then proceed to online state
                if (curState is OnlineState)
                    DisposeCurrentStateAndCreateInitialOnlineState();
            }

            Runtime.IContext hostContext = _contextFactory.Create(_sessionTracker);
            // ContextManager.CurrentContext is replaced here, so code reading the context after
            // this point, including InitializeState, sees the new session.
            ContextManager.CurrentContext = hostContext;
            
            // With the network up, Initial, InstanceDeleted, InstanceRetired and AuthRequired go
            // to Online; with it down, those plus InitialOffline go to Offline. Online, Offline
            // and LicenseExpired are left as they are.
            if (_netManager.IsNetworkAvailable())
            {
                if (curState is InitialState || curState is InstanceDeletedState
                                               || curState is InstanceRetiredState
                                               || curState is AuthRequiredState)
                {
                    DisposeCurrentStateAndCreateOnlineState();
                }
            }
            else
            {
                if (curState is InitialState || curState is InitialOfflineState
                                               || curState is InstanceDeletedState
                                               || curState is InstanceRetiredState
                                               || curState is AuthRequiredState)
                {
                    DisposeCurrentStateAndCreateOfflineState();
                }
            }
            //log the new state
            _log.Info("SyncState after reconfig : " + GetCurrentState());
            _log.Debug(ContextManager.CurrentContext);

            
            // Only for a new instance: the tray is told the old and new instance ids, where the
            // old id is null when there was no session, and the updater restarts the service.
            if (isNewInstance)
            {
                SendInstanceChangedNotification(oldSession?.InstanceId, e.Request.InstanceId);
                //after context switching and state reinitialization, we force a sync.
                _log.Info("SyncStateManager::RestartService()");
                RestartService();
            }
        }

        private void WhenTokenRefreshError(TokenRefreshErrorEvent e)
        {
            _log.Debug("SyncStateManager received token refresh error event");
            // The session is flagged with the current time on every error, even when already in
            // AuthRequiredState.
            _sessionTracker.FlagSessionForAuth(DateTimeOffset.Now);
            
            // Only the first error since leaving AuthRequiredState changes state and sends a
            // refresh request; that request may block this handler while the network is down.
            if (!(GetCurrentState() is AuthRequiredState))
            {
                _log.Debug("SyncStateManager: Revert to AuthRequiredState");
                DisposeCurrentStateAndCreateAuthRequiredState();
                SendRefreshTokenRequest();
            }
        }

        /// <summary>
        /// Starts ccUpdater.exe with the fixed argument RenmeNiaXE, hidden and without the shell,
        /// and returns without waiting for it; a failure to start throws to the caller.
        /// </summary>
        private static void RestartService()
        {
            Process process = new Process();
            ProcessStartInfo startInfo = new ProcessStartInfo();
            startInfo.CreateNoWindow = true;
            startInfo.FileName = "ccUpdater.exe";
            startInfo.Arguments = "RenmeNiaXE";
            startInfo.LoadUserProfile = false;
            startInfo.UseShellExecute = false;
            startInfo.WindowStyle = ProcessWindowStyle.Hidden;
            process.StartInfo = startInfo;
            process.Start();
        }

        /// <summary>
        /// Creates the state lazily on first read under the lock. Unlike the states built by the
        /// transition methods, the state from InitializeState is not passed to the agent and does
        /// not start polling.
        /// </summary>
        public SyncState GetCurrentState()
        {
            SyncState state;
            lock (syncRoot)
            {
                if (_currentState == null)
                    _currentState = InitializeState();
                state = _currentState;
            }
            return state;
        }

        /// <summary>
        /// Every transition method follows this pattern under the lock: dispose and clear the old
        /// state, create the new one, pass it to the agent and log it. GetCurrentState therefore
        /// cannot read _currentState in the middle of a swap.
        /// </summary>
        private void DisposeCurrentStateAndCreateInitialOfflineState()
        {
            lock (syncRoot)
            {
                if (_currentState != null)
                {
                    _currentState.Dispose();
                    _currentState = null;
                }

                _currentState = new InitialOfflineState();
                _agent.SetCurrentSyncState(_currentState);
                _log.Info("CURRENT_STATE: InitialOffline");
            }
        }

        private void DisposeCurrentStateAndCreateInitialOnlineState()
        {
            lock (syncRoot)
            {
                if (_currentState != null)
                {
                    _currentState.Dispose();
                    _currentState = null;
                }

                _currentState = new InitialState();
                _agent.SetCurrentSyncState(_currentState);
                _log.Info("CURRENT_STATE: IntialOnline ");
            }
        }

        private void DisposeCurrentStateAndCreateAuthRequiredState()
        {
            lock (syncRoot)
            {
                if (_currentState != null)
                {
                    _currentState.Dispose();
                    _currentState = null;
                }

                _currentState = new AuthRequiredState();
                _agent.SetCurrentSyncState(_currentState);
                _log.Info("CURRENT_STATE: AuthRequired");
            }
        }

        private void DisposeCurrentStateAndCreateLicenseExpiredState()
        {
            lock (syncRoot)
            {
                if (_currentState != null)
                {
                    _currentState.Dispose();
                    _currentState = null;
                }

                _currentState = new LicenseExpiredState();
                _agent.SetCurrentSyncState(_currentState);
                _log.Info("CURRENT_STATE: LicenseExpired ");
            }
        }

        private void DisposeCurrentStateAndCreateInstanceRetiredState()
        {
            lock (syncRoot)
            {
                if (_currentState != null)
                {
                    _currentState.Dispose();
                    _currentState = null;
                }

                _currentState = new InstanceRetiredState();
                _agent.SetCurrentSyncState(_currentState);
                _log.Info("CURRENT_STATE: InstanceRetired ");
            }
        }

        private void DisposeCurrentStateAndCreateInstanceDeletedState()
        {
            lock (syncRoot)
            {
                if (_currentState != null)
                {
                    _currentState.Dispose();
                    _currentState = null;
                }

                _currentState = new InstanceDeletedState();
                _agent.SetCurrentSyncState(_currentState);
                _log.Info("CURRENT_STATE: InstanceDeleted");
            }
        }

        private void DisposeCurrentStateAndCreateOfflineState()
        {
            lock (syncRoot)
            {
                if (_currentState != null)
                {
                    _currentState.Dispose();
                    _currentState = null;
                }
                _log.Debug("creating offline state");
                _currentState = new OfflineState();
                _agent.SetCurrentSyncState(_currentState);
                _log.Info("CURRENT_STATE: " + _currentState);
            }
        }

        private void DisposeCurrentStateAndCreateOnlineState()
        {
            lock (syncRoot)
            {
                if (_currentState != null)
                {
                    _currentState.Dispose();
                    _currentState = null;
                }

                _currentState = new OnlineState();
                _agent.SetCurrentSyncState(_currentState);
                // Only the Online transition starts polling, and it does so after the agent
                // already holds the new state.
                _currentState.StartPolling();
                _log.Info("CURRENT_STATE: Online ");
            }
        }

        /// <summary>
        /// With the network up, a last login gives Online and none gives Initial; with it down, the
        /// same test gives Offline or InitialOffline. Instance, license and auth states are never
        /// chosen here.
        /// </summary>
        private SyncState InitializeState()
        {
            SyncState state;
            var session = ContextManager.CurrentContext.LastLogin;
            if (_netManager.IsNetworkAvailable())
            {
                if (session == null)
                    state = new InitialState();
                else
                    state = new OnlineState();
            }
            else
            {
                if (session == null)
                    state = new InitialOfflineState();
                else
                    state = new OfflineState();
            }
            _log.Info("CURRENT_STATE: " + state);
            return state;
        }
    }
}
