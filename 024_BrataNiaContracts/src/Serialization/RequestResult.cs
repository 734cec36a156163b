using System.Collections.Generic;
using System.Runtime.Serialization;
using BrataNia.Contracts.DataContracts;

namespace Leap.Common.Serialization
{
    /// <summary>
    /// Outcome of a subscription request: the record as XML, or the server paths of the files
    /// that hold it.
    /// </summary>
    [DataContract]
    public class RequestResult
    {
        [DataMember] public ResultCode Code { get; set; }
        [DataMember] public string ResultXml { get; set; }
        [DataMember] public List<string> ResultFiles { get; set; }
    }
}
