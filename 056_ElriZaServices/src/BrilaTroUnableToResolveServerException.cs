/*
 * An ApplicationException subclass whose two constructors only forward a message, and optionally
 * an inner exception, to the base class.
 */
using System;

namespace ElriZa.Services
{
    public class BrilaTroUnableToResolveServerException : ApplicationException
    {
        public BrilaTroUnableToResolveServerException(string Message) : base(Message)
        {
        }

        public BrilaTroUnableToResolveServerException(string Message, Exception InnerException) : base(Message, InnerException)
        {
        }
    }
}
