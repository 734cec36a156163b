/*
 * Defines a serializable exception type whose four constructors only forward their message, inner
 * exception or serialization data to Exception.
 */
using System;
using System.Runtime.Serialization;

namespace BrataNia.Client.Sync.Handler
{
    [Serializable]
    public class UnknownSyncDataTypeException : Exception
    {
        public UnknownSyncDataTypeException() {}
        public UnknownSyncDataTypeException(string message) : base(message) {}
        public UnknownSyncDataTypeException(string message, Exception innerException) : base(message, innerException) {}

        public UnknownSyncDataTypeException(SerializationInfo serializationInfo, StreamingContext context) : base(serializationInfo, context) {}
    }
}
