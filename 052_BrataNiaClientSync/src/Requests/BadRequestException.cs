/*
 * Exception thrown for requests rejected as malformed or unsupported, for example by request
 * parsing and file-name checks in this document. It provides the four standard exception
 * constructors, including the serialization one.
 */
using System;
using System.Runtime.Serialization;

namespace BrataNia.Client.Sync.Requests
{
    [Serializable]
    public class BadRequestException : Exception
    {
        public BadRequestException()
        {
        }

        public BadRequestException(string message)
            : base(message)
        {
        }

        public BadRequestException(string message, Exception innerException)
            : base(message, innerException)
        {
        }

        public BadRequestException(SerializationInfo serializationInfo, StreamingContext context)
            : base(serializationInfo, context)
        {
        }
    }
}
