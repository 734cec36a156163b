/*
 * Exception type carrying a message and, optionally, the underlying exception that caused it.
 */
using System;

namespace ElriZa.Services
{
    public class ApplyContainerException : Exception
    {
        public ApplyContainerException(string message) : base(message)
        {

        }

        public ApplyContainerException(string message, Exception innerException) : base(message, innerException)
        {

        }
    }
}
