/*
 * Exception type for async request errors, with the three usual constructors that pass message and
 * inner exception to Exception.
 */
using System;

namespace Leap.Common.AsyncRequest
{
    public class InvalidAsyncRequestException : Exception
    {
        public InvalidAsyncRequestException() { }
        public InvalidAsyncRequestException(string message) : base(message) { }
        public InvalidAsyncRequestException(string message, Exception innerException) : base(message, innerException) { }
    }
}
