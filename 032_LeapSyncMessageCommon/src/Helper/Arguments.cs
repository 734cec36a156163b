/*
 * Guard helpers that throw when a string is null or empty, an object is null, or a caller-supplied
 * predicate rejects a value.
 */
using System;

namespace Leap.SyncMessage.Common.Helper
{
    public static class Arguments
    {
        /// <summary>
        /// message becomes the exception text, not a parameter name.
        /// </summary>
        public static void EnsureNotNullOrEmpty(string s, string message)
        {
            if(String.IsNullOrEmpty(s))
                throw new ArgumentException(message);
        }

        public static void EnsureNotNull(object obj, string argname)
        {
            // argname is passed as the exception's parameter name.
            if (obj == null)
                throw new ArgumentNullException(argname);
        }

        public static void Ensure<T>(Predicate<T> predicate, T args, string errorMessage)
        {
            if (!predicate(args))
                throw new ArgumentException(errorMessage);
        }
    }
}
