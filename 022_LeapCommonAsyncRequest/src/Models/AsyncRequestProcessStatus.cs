using System.ComponentModel;

namespace Leap.Common.AsyncRequest.Models
{
    public enum AsyncRequestProcessStatus
    {
        /// <summary>
        /// The request is processing by async processor.
        /// </summary>
        [Description("the request is being processing")]
        Processing,

        /// <summary>
        /// The process is completed in the async worker without any errors.
        /// </summary>
        [Description("the request is finished")]
        Finished,

        /// <summary>
        /// The process failed in async worker.
        /// </summary>
        [Description("the request is failed")]
        Failed,

        /// <summary>
        /// The request was not found is the repository.
        /// </summary>
        [Description("the request is not found")]
        RequestIdNotFound,

        /// <summary>
        /// The request timed out when the async worker was working on it.
        /// </summary>
        [Description("the request timed out.")]
        Timedout,

        /// <summary>
        /// The request is been created by Createing an new entry in the async requests table.
        /// It is the default process status 
        /// </summary>
        [Description("the request is waiting for processing")]
        Queued,

        // The names the desktop client (043) reads the same statuses by.
        InProcess = Processing,
        Completed = Finished,
        Received = Queued
    }
}
