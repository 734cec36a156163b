/*
 * Application exception holding only a message, passed straight to the base constructor.
 */
using System;

namespace ElriZa.Content.Evaluator.Exceptions
{
    public class MappingNotFoundException : ApplicationException
    {
        public MappingNotFoundException(string message): base(message)
        {
        }
    }
}
