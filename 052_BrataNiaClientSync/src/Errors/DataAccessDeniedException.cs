/*
 * Defines an exception type with the four usual Exception constructors, each passing its arguments
 * straight to the base class, including the one that rebuilds an instance from serialization data.
 */
using System;
using System.Runtime.Serialization;

namespace BrataNia.Client.Sync.Errors
{
    public class DataAccessDeniedException : Exception
    {
        public DataAccessDeniedException() { }
        public DataAccessDeniedException(string message) : base(message) { }
        public DataAccessDeniedException(string message, Exception innerException) : base(message, innerException) { }
        public DataAccessDeniedException(SerializationInfo serInfo, StreamingContext streamingContext) : base(serInfo, streamingContext) { }
    }
}
