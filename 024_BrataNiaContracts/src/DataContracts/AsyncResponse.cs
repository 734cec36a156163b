/*
 * Carries the outcome of an asynchronous request: its id, instance, numeric process and request
 * type codes, and the result payload as a JSON string.
 */
using System;
using System.Runtime.Serialization;

namespace BrataNia.Contracts.DataContracts
{
    [DataContract]
    public class AsyncResponse
    {
        [DataMember]
        public Guid RequestId { get; set; }

        [DataMember]
        public Guid InstanceId { get; set; }

        [DataMember]
        public int ProcessStatus { get; set; }

        [DataMember]
        public string JsonResult { get; set; }

        [DataMember]
        public int RequestType { get; set; }
    }

}
