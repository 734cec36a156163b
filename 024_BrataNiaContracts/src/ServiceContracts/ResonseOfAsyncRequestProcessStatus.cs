namespace BrataNia.Contracts.ServiceContracts
{
    /// <summary>
    /// Values of AsyncResponse.ProcessStatus as GetResonseOfAsyncRequest returns it: the numbers of
    /// the server's async request store (Leap.Common.AsyncRequest's AsyncRequestProcessStatus).
    /// Waiting and Incomplete are the names the list requests wait on a running request by.
    /// </summary>
    public static class ResonseOfAsyncRequestProcessStatus
    {
        public const int Processing = 0;
        public const int Successful = 1;
        public const int Error = 2;
        public const int NotFound = 3;
        public const int Timedout = 4;
        public const int Queued = 5;
        public const int Waiting = Processing;
        public const int Incomplete = Processing;
    }
}
