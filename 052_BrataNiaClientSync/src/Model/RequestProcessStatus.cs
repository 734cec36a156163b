/*
 * Integer status codes for request processing; Processing is 0, so an uninitialised int reads as
 * Processing.
 */
namespace BrataNia.Client.Sync.Model
{
    internal struct RequestProcessStatus
    {
        public const int Finished = 1;
        public const int Processing = 0;
        public const int Error = 2;
    }
}
