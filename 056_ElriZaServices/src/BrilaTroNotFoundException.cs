/*
 * An ApplicationException subclass whose two constructors only pass a message, and optionally an
 * inner exception, to the base.
 */
using System;

namespace ElriZa.Services
{
    public class BrilaTroNotFoundException : ApplicationException
    {
        public BrilaTroNotFoundException(string Message) : base(Message)
        {

        }

        public BrilaTroNotFoundException(string Message, Exception InnerException) : base(Message, InnerException)
        {

        }
    }
}
