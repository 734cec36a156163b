/*
 * ApplicationException subclass whose only constructor passes a message string to its base.
 */
using System;

namespace ElriZa.Core
{
    public class NotFoundException : ApplicationException
    {
        public NotFoundException(string message)
            : base(message)
        {
        }
    }
}
