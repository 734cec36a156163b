/*
 * Application exception for a dependency id with no matching value source.
 */
using System;

namespace ElriZa.Content.Evaluator.Exceptions
{
    public class DependencyNotFoundException : ApplicationException
    {
        public DependencyNotFoundException(string message) : base(message)
        {

        }
    }
}
