/*
 * Pairs a type name with an integer version, both required. The list type is a collection data
 * contract, so it serializes as a plain repeated list of those pairs.
 */
using System;
using System.Runtime.Serialization;

namespace BrataNia.Contracts.DataContracts
{
    [DataContract]
    public class AdminDataVersion
    {
        [DataMember(IsRequired = true)]
        public string Type { get; set; }

        [DataMember(IsRequired = true)]
        public Int32 Version { get; set; }
    }

    [CollectionDataContract]
    public class AdminDataVersionList : System.Collections.ObjectModel.Collection<AdminDataVersion> {}
}
