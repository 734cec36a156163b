/*
 * Base for sync tasks that take data items one at a time and push them to a service. DoSync calls
 * GetNext until it returns null. Each item goes through RetrySync, which calls the subclass's
 * TrySync up to three times, and then OnSuccess or OnFailure. An outer Polly policy keeps retrying
 * the same item while the service is unreachable or too busy, but name resolution and security
 * negotiation failures escape DoSync.
 */
using System;
using System.ServiceModel;
using log4net;
using BrataNia.Client.Sync.Model;
using BrataNia.Client.Sync.Tasks;
using Polly;

namespace BrataNia.Client.Sync.Tasks
{
    public abstract class AbstractSyncTask<T> : ISyncTask
    {
        private readonly string _name;
        protected AbstractSyncTask(string name)
        {
            _name = name;
            this.Log = LogManager.GetLogger(this.GetType().Name);
        }

        public ILog Log { get; set; }
        public void DoSync()
        {
            BaseData<T> data = this.GetNext();
            while (data != null)
            {
                // A new policy per item restarts the delay count. Waits are 2^(attempt-1) seconds
                // for attempts 1 to 6 (1, 2, 4, 8, 16, 32) and 60 seconds from attempt 7 on, with
                // no practical limit on attempts.
                var policy = Policy
                                .Handle<EndpointNotFoundException>()
                                .Or<ServerTooBusyException>()
                                .WaitAndRetry(int.MaxValue, attempt => TimeSpan.FromSeconds(attempt < 7 ? Math.Pow(2, attempt - 1) : 60),
                                    (exception, attempt) =>
                                    {
                                        if (exception is EndpointNotFoundException)
                                            Log.Error($"service unreachable, retry in {attempt.TotalSeconds}s");
                                        else if (exception is ServerTooBusyException)
                                            Log.Error($"server too busy, retry in {attempt.TotalSeconds}s");
                                    });
                
                policy.Execute(() =>
                {
                    if (this.RetrySync(data))
                    {
                        this.OnSuccess(data);
                    }
                    else
                    {
                        this.OnFailure(data);
                    }
                    // GetNext runs inside the policy only after OnSuccess or OnFailure, so a
                    // retried execution repeats the same item and data advances only once the item
                    // is settled.
                    data = this.GetNext();
                });
            }
        }

        /// <summary>
        /// Returns true on the first TrySync that succeeds. A ProtocolException stops at once with
        /// false, while other unlisted exceptions are logged and each uses up one try, so three of
        /// them give false. The rethrown types skip the count and reach the outer policy or the
        /// caller.
        /// </summary>
        private bool RetrySync(BaseData<T> data)
        {
            int triesLeft = MaxRetry;
            bool success;

            for (; triesLeft > 0; triesLeft--)
            {
                try
                {
                    this.TrySync(data);
                    return true;
                }
                catch (EndpointNotFoundException)
                {
                    throw;
                }
                catch (ServerTooBusyException)
                {
                    throw;
                }
                catch (ProtocolException ex)
                {
                    //messed up the syncfile... move it to the badfile and id like to see it.
                    this.Log.Error(ex.Message);
                    success = false;
                    break;
                }
                catch (System.Net.Http.HttpRequestException ex) when (ex.InnerException is System.Net.WebException exception
                    && exception.Status == System.Net.WebExceptionStatus.NameResolutionFailure)
                {
                    throw;
                }
                catch (System.ServiceModel.Security.SecurityNegotiationException ex)
                {
                    Log.Warn(ex);
                    throw;
                }
                catch (Exception e)
                {
                    this.Log.Error(e);
                    continue;
                }
            }

            return false;
        }

        protected abstract BaseData<T> GetNext();

        protected abstract void OnSuccess(BaseData<T> data);

        protected abstract void OnFailure(BaseData<T> data);

        protected abstract void TrySync(BaseData<T> data);

        public string Name
        {
            get { return _name; }
        }

        private const int MaxRetry = 3;
    }
}
