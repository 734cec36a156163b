/*
 * Exception for a dependency cycle that carries the involved sources as a stack and builds a
 * message naming each one.
 */
using ElriZa.Content.Models;
using System;
using System.Collections.Generic;

namespace ElriZa.Content.Evaluator.Exceptions
{
    public class CircularDependencyException : ApplicationException
    {
        private Stack<IValueSource> _valueSources;
        public CircularDependencyException(string message, Stack<IValueSource> valueSources) : base(message)
        {
            _valueSources = valueSources;
        }

        public Stack<IValueSource> ValueSources { get => _valueSources;}

        /// <summary>
        /// Enumerates the stack from top to bottom, one line per source; e.g. a cycle of Question A
        /// and Question B gives lines "Question 'A'", "Question 'B'", "Question 'A'".
        /// </summary>
        public static string GenerateErrorMessage(Stack<IValueSource> valueSources)
        {
            var message = "Circular dependency detected on the following:";
            foreach (var item in valueSources)
            {
                message += "\n" + item.TypeName + " '" + item.Name + "'";
            }
            return message;
        }
    }
}
