/*
 * Result of CreateAsync: Success tells whether the put succeeded, Request is the request passed
 * in, and Error is set only on failure.
 */
using System;

namespace Leap.Common.AsyncRequest.Models
{
    public class CreateAsyncRequestResponse<T> where T : class
    {
        public CreateAsyncRequestResponse(bool success, NewAsyncRequest<T> req, Exception error = null)
        {
            Success = success;
            Request = req;
            Error = error;

        }

        public Exception Error { get; }
        public bool Success { get; }
        public NewAsyncRequest<T> Request { get; }
    }
}
