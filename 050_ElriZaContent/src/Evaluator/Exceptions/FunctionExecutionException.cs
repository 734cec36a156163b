/*
 * Application exception that takes only a message and passes it to the base class.
 */
using ElriZa.Content.Models;
using System;

namespace ElriZa.Content.Evaluator.Exceptions
{
    public class FunctionExecutionException : ApplicationException
    {
        public FunctionExecutionException(string message) : base(message)
        {
        }
    }
}
