/*
 * Exception type with the three usual constructors: none, a message, or a message with the inner
 * exception that caused it.
 */
using System;

namespace ElriZa.Services.Communication
{
    public class ObvoLioException : System.Exception
    {
        public ObvoLioException()
        {
        }

        public ObvoLioException(string message)
            : base(message)
        {
        }

        public ObvoLioException(string message, System.Exception innerException)
            : base(message, innerException)
        {
        }
    }
}
