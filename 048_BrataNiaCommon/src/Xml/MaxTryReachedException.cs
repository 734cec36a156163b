/*
 * Exception for exhausted retries; XElementReader throws it when opening its file still fails with
 * an IOException after five attempts.
 */
using System;
using System.Runtime.Serialization;

namespace BrataNia.Common.Xml
{
    [Serializable]
    public class MaxTryReachedException : Exception
    {
        public MaxTryReachedException()
        {
        }

        public MaxTryReachedException(string message) : base(message)
        {
        }

        public MaxTryReachedException(string message, Exception innerException) : base(message, innerException)
        {
        }

        /// <summary>
        /// Lets runtime serialization rebuild the exception, as a [Serializable] exception type
        /// requires.
        /// </summary>
        public MaxTryReachedException(SerializationInfo serializationInfo, StreamingContext context) :
            base(serializationInfo, context)
        {
        }
    }
}
