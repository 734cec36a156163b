/*
 * Defines result contracts for asynchronous and put calls. AsyncResponse carries a request id,
 * status code and optional error, and AsyncRequestError holds two error-code constants. PutResult
 * builds success, allocation-missing and internal-error results from a static table that maps
 * codes to descriptions.
 */
using System.Runtime.Serialization;

namespace BrataNia.Contracts.ServiceContracts
{
    [DataContract]
    public class AsyncResponse
    {
        [DataMember]
        public System.Guid RequestId { get; set; }

        [DataMember]
        public AsyncRequestError Error { get; set; }

        [DataMember]
        public int StatusCode { get; set; }
    }

    [DataContract]
    public class  AsyncRequestError
    {
        /// <summary>
        /// These constants are not data members; only ErrorCode and ErrorDescription are
        /// serialized, so peers see just the numbers.
        /// </summary>
        public const int ResponseForRequestNotFound = 2;
        public const int ProcessRequestFailed = 3;

        [DataMember]
        public int ErrorCode { get; set; }

        [DataMember]
        public string ErrorDescription { get; set; }
    }
    [DataContract]
    public class PutResult
    {
        /// <summary>
        /// Codes 1, 3 and 500 each have an entry in Errors.
        /// </summary>
        public const int ErrorInvalidData = 1;

        public const int ErrorAllocationNotFound = 3;
        public const int GenericError = 500;

        /// <summary>
        /// The factories read descriptions through the indexer, so a code used by a factory needs
        /// an entry here or the call throws KeyNotFoundException.
        /// </summary>
        public static readonly System.Collections.Generic.Dictionary<int, string> Errors =
            new System.Collections.Generic.Dictionary<int, string>
            {
                {ErrorInvalidData, "the data is invalid"},
                {ErrorAllocationNotFound, "allocation not found for the firm."},
                {GenericError, "Internal error."}
            };

        [DataMember]
        public int ErrorCode { get; set; }

        [DataMember]
        public string ErrorDescription { get; set; }

        [DataMember]
        public string ErrorDetails { get; set; }

        public static PutResult CreatAllocationNotFoundError()
        {
            return new PutResult
            {
                ErrorCode = ErrorAllocationNotFound,
                ErrorDescription = Errors[ErrorAllocationNotFound]
            };
        }

        /// <summary>
        /// Returns code 500 with its table description plus caller-supplied details, which are
        /// serialized as they are.
        /// </summary>
        public static PutResult CreateServerInternalError(string errorDetails)
        {
            return new PutResult
            {
                ErrorCode = GenericError,
                ErrorDescription = Errors[GenericError],
                ErrorDetails = errorDetails
            };
        }

        /// <summary>
        /// A success result leaves ErrorCode at 0, which matches no error constant, and leaves both
        /// descriptions null.
        /// </summary>
        public static PutResult CreateSuccessResult()
        {
            return new PutResult();
        }
    }
}
