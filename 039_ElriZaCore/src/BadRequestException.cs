/*
 * ApplicationException subclass whose only constructor passes a message string to its base.
 */
using System;

namespace ElriZa.Core
{
    public class BadRequestException : ApplicationException
    {
        public BadRequestException(string message)
            : base(message)
        {
        }
    }
}
