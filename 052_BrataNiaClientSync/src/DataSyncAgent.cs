/*
 * Drives periodic syncing: a two-second auto-repeating timer calls Sync on whichever state object
 * is current, and SetCurrentSyncState can swap that state at any time. The constructor takes the
 * initial state from the state manager and collects the local and online request managers. Start
 * starts the timer, both managers and the current state's polling; Stop reverses them and logs any
 * failure instead of throwing.
 */
using BrataNia.Client.Sync.Channel;
using BrataNia.Client.Sync.Configuration;
using BrataNia.Client.Sync.Repositories;
using BrataNia.Client.Sync.Requests;
using BrataNia.Client.Sync.State;
using RenteFen.Client.Common.Session;
using System;
using System.Threading;
using System.Timers;
using log4net;
using Timer = System.Timers.Timer;

namespace BrataNia.Client.Sync
{
	public class DataSyncAgent : IDataSyncAgent
	{
		private SyncState _currentState;
		private readonly ILog _log;
		private readonly Timer _syncTimer;
		private static readonly object syncRoot = new object();
		private readonly IRequestManager _localRequestsManager;
		private readonly IRequestManager _requestManager;
		private readonly ISyncStateManager _stateManager;

		public DataSyncAgent() : this(null)
		{
		}

		public DataSyncAgent(ISyncStateManager stateManager)
		{
			_log = LogManager.GetLogger("DataSyncAgent");
			_syncTimer = new Timer(2000) { AutoReset = true };
			_syncTimer.Elapsed += TimeToSync;

			_stateManager = stateManager ?? new SyncStateManager(this, null, null, null, null, null, null);
			_currentState = _stateManager.GetCurrentState();

			_localRequestsManager = RequestManager.GetLocalRequestManager();
			_requestManager = RequestManager.GetOnlineRequestManager();

			_localRequestsManager.Collect();
			_requestManager.Collect();
		}

		public void SetCurrentSyncState(SyncState state)
		{
			// Interlocked.Exchange publishes the new state with a full fence, so the timer thread
			// sees it on its next tick; Start and Stop act on whichever state is current when they
			// run.
			Interlocked.Exchange(ref _currentState, state);
		}

		private SyncState GetCurrentSyncState()
		{
			return _currentState;
		}

		private void TimeToSync(object state, ElapsedEventArgs e)
		{
			var syncState = GetCurrentSyncState();
			if (syncState == null)
				return;

			// Timer ticks fire on pool threads and can overlap, so TryEnter skips a tick while an
			// earlier Sync is still running instead of queueing it. The lock is static and shared
			// by every agent instance.
			if (Monitor.TryEnter(syncRoot))
			{
				try
				{
					syncState.Sync();
				}
				catch (Exception ex)
				{
					_log.Error(ex);
				}
				finally
				{
					Monitor.Exit(syncRoot);
				}
			}
		}

		public void Start()
		{
			_syncTimer.Start();
			_log.Info("syncTimer started.");
			_localRequestsManager.Start();
			_requestManager.Start();

			_currentState.StartPolling();

			_log.Info("sync agent started.");
		}

		public void Stop()
		{
			_log.Info("stopping data sync agent...");
			try
			{
				_syncTimer.Stop();
				_log.Info("syncTimer stopped.");

				_localRequestsManager.Stop();
				_requestManager.Stop();

				_currentState.StopPolling();
			}
			catch (Exception ex)
			{
				_log.Error(ex);
			}

			_log.Info("data sync agent stopped.");
		}
	}
}
