/*
 * Retries a synchronous action whenever it throws the chosen exception type, waiting a fixed
 * interval between attempts; the default is three attempts with no wait.
 */
using System;
using System.Threading;
using System.Threading.Tasks;

namespace RenteFen.Client.Common.Utils;

public class Retry
{
    private readonly int _maxAttemptCount;
    private readonly TimeSpan _retryInterval;

    public Retry() : this(maxAttemptCount: 3, retryInterval: TimeSpan.FromSeconds(0))
    {
    }

    public Retry(int maxAttemptCount, TimeSpan retryInterval)
    {
        _maxAttemptCount = maxAttemptCount;
        _retryInterval = retryInterval;
    }

    public async Task<T> DoAsync<T, TE>(Func<T> action, CancellationToken cancellationToken = default(CancellationToken)) where TE: Exception
    {
        var attempted = 0;
        while (true)
        {
            try
            {
                // Other exception types propagate at once without a retry, and a token cancelled
                // during a wait ends the loop with TaskCanceledException.
                return action();
            }
            catch (TE)
            {
                attempted++;
                // With three attempts, the first and second failures wait and retry and the third
                // rethrows the original exception; a count of 0 or 1 still runs the action once.
                if (attempted >= _maxAttemptCount) 
                    throw;
                // Wait before re-try
                await Task.Delay(_retryInterval, cancellationToken);
            }
        }
    }
    
    public async Task DoAsync<TE>(Action action, CancellationToken cancellationToken = default(CancellationToken)) where TE : Exception
    {
        await DoAsync<object, TE>(() =>
        {
            action();
            return null;
        }, cancellationToken);
    }
}
