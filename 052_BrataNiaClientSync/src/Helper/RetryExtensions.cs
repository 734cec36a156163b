using System;
using RenteFen.Client.Common.Utils;

namespace BrataNia.Client.Sync
{
    /// <summary>
    /// The blocking form of Retry that the sync client calls: runs the action, retrying on TE with the
    /// attempts and interval the Retry was made with.
    /// </summary>
    public static class RetryExtensions
    {
        public static void Do<TE>(this Retry retry, Action action) where TE : Exception
        {
            retry.DoAsync<object, TE>(() =>
            {
                action();
                return null;
            }).GetAwaiter().GetResult();
        }
    }
}
