/*
 * Pairs a Guid with a long as one composite key; both parts are required when deserialized.
 */
using System;
using System.Runtime.Serialization;

namespace BrataNia.Contracts.DataContracts {

    [DataContract]
    public class GuidLongKey
    {
        [DataMember(IsRequired = true)]
        public Guid GuidKey { get; set; }
        
        [DataMember(IsRequired = true)]
        public long LongKey { get; set; }
    }   
}
