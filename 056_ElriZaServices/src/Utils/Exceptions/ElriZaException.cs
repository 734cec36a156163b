using System;

namespace ElriZa.Services.Utils.Exceptions
{
    /// <summary>
    /// An error a service call has already reported to the user; callers catch it to skip their own error message.
    /// </summary>
    public class ElriZaException : Exception
    {
        public ElriZaException(string message) : base(message)
        {

        }

        public ElriZaException(string message, Exception innerException) : base(message, innerException)
        {

        }
    }
}
