using System;

namespace Leap.SyncMessage.Common.Exceptions
{
    /// <summary>
    /// A request whose data fails validation.
    /// </summary>
    public class BadDataException : Exception
    {
        public BadDataException(string message) : base(message)
        {
        }
    }
}
