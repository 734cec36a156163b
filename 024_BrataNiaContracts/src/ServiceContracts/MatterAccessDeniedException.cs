/*
 * An exception type with the four standard constructors. The Serializable attribute and the
 * SerializationInfo constructor let instances be rebuilt when binary serialization is used.
 */
using System;
using System.Runtime.Serialization;

namespace BrataNia.Contracts.ServiceContracts
{
    [Serializable]
    public class MatterAccessDeniedException : Exception
    {
        public MatterAccessDeniedException() { }

        public MatterAccessDeniedException(string message) : base(message) { }

        public MatterAccessDeniedException(string message, Exception innerException) : base(message, innerException) { }

        public MatterAccessDeniedException(SerializationInfo serInfo, StreamingContext streamContext) : base(serInfo, streamContext) { }
    }
}
