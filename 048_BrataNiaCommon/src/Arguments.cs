/*
 * Argument guards that throw ArgumentException or ArgumentNullException when a string is null or
 * empty, an object is null, or a predicate rejects a value.
 */
using System;

namespace BrataNia.Common
{
    public static class Arguments
    {
        public static void EnsureNotNullOrEmpty(string s, string message)
        {
            if (string.IsNullOrEmpty(s))
                throw new ArgumentException(message);
        }

        public static void EnsureNotNull(object obj, string argname)
        {
            if (obj is null)
                throw new ArgumentNullException(argname);
        }

        /// <summary>
        /// The predicate runs against args, and any exception it throws escapes unchanged.
        /// </summary>
        public static void Ensure<T>(Predicate<T> predicate, T args, string errorMessage)
        {
            if (!predicate(args))
                throw new ArgumentException(errorMessage);
        }
    }
}
