/*
 * Exception type for user data that cannot be found, marked Serializable and given the usual four
 * constructors, all of which only forward their arguments to Exception without adding state.
 */
using System;
using System.Runtime.Serialization;

namespace RenteFen.Client.Common.Errors
{
    [Serializable]
    public class UserDataNotFoundException : Exception
    {
        public UserDataNotFoundException()
        {
        }

        public UserDataNotFoundException(string message) : base(message)
        {
        }

        public UserDataNotFoundException(string message, Exception innerException) : base(message, innerException)
        {
        }

        public UserDataNotFoundException(SerializationInfo serializationInfo, StreamingContext context) : base(serializationInfo, context)
        {
        }
    }
}
