/*
 * Defines an exception type whose four constructors only forward their message, inner exception or
 * serialization data to the base Exception constructors.
 */
using System;
using System.Runtime.Serialization;

namespace BrataNia.Client.Sync.Errors
{
    public class UnzipException : Exception
    {        
        public UnzipException() { }
        public UnzipException(string message) : base(message) { }
        public UnzipException(string message, Exception innerException) : base(message, innerException) { }
        public UnzipException(SerializationInfo serInfo, StreamingContext streamingContext) : base(serInfo, streamingContext) { }
    }
}
