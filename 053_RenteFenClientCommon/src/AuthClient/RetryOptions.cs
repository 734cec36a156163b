/*
 * Reruns an async operation when it throws AuthApiException, waiting between attempts with
 * exponential backoff capped at MaxDelay and optional ±20% jitter. By default it makes three
 * attempts, starting with a one-second wait.
 */
using System;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace RenteFen.Client.Common.AuthClient;

public class RetryOptions
{
    public int MaxAttempts { get; set; } = 3;
    public TimeSpan InitialDelay { get; set; } = TimeSpan.FromSeconds(1);
    public TimeSpan MaxDelay { get; set; } = TimeSpan.FromSeconds(30);
    public double BackoffMultiplier { get; set; } = 2.0;
    public bool UseJitter { get; set; } = true;
}

public static class HttpRequestRetry
{
    private static readonly Random _random = new();

    public static async Task ExecuteAsync(
        Func<Task> action,
        RetryOptions? options = null,
        Func<AuthApiException, bool>? shouldRetry = null,
        CancellationToken cancellationToken = default)
    {
        // Adapts a void action to the generic overload by returning null, so both overloads share
        // one loop.
        await ExecuteAsync<object?>(async () =>
        {
            await action();
            return null;
        }, options, shouldRetry, cancellationToken);
    }
    
    public static async Task<T> ExecuteAsync<T>(
        Func<Task<T>> action,
        RetryOptions? options = null,
        Func<AuthApiException, bool>? shouldRetry = null,
        CancellationToken cancellationToken = default)
    {
        options ??= new RetryOptions();
        // Without a predicate every AuthApiException is retried; other exception types always
        // propagate on the first failure.
        shouldRetry ??= _ => true;

        var attemp = 0;
        var delay = options.InitialDelay;

        while (true)
        {
            attemp++;
            try
            {
                return await action();
            }
            catch (AuthApiException ex)
            {
                // MaxAttempts counts calls, not retries: with the default 3 the action runs up to
                // three times, and a value of 1 or less never retries.
                if (attemp < options.MaxAttempts && shouldRetry(ex))
                {
                    var actualDelay = options.UseJitter ? AddJitter(delay) : delay;
                    await Task.Delay(actualDelay, cancellationToken);

                    // The cap applies to the base delay, and jitter is added to it afterwards, so
                    // an actual wait can exceed MaxDelay by up to 20%.
                    delay = TimeSpan.FromMilliseconds(
                        Math.Min(
                            delay.TotalMilliseconds * options.BackoffMultiplier,
                            options.MaxDelay.TotalMilliseconds
                        )
                    );
                }
                else
                {
                    throw;
                }
            }
        }
    }

    private static TimeSpan AddJitter(TimeSpan delay)
    {
        // The offset is uniform within ±20% of the delay, so 1000 ms becomes a wait between 800
        // and 1200 ms.
        var jitter = delay.TotalMilliseconds * 0.2 * (_random.NextDouble() * 2 - 1);
        return TimeSpan.FromMilliseconds(delay.TotalMilliseconds + jitter);
    }
}
