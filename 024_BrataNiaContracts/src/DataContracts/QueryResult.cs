/*
 * Returns a query's output as an array of strings, tagged with a QueryResultType value.
 */
using System.Runtime.Serialization;

namespace BrataNia.Contracts.DataContracts
{
    [DataContract]
    public class QueryResult
    {
        [DataMember]
        public QueryResultType ResultType { get; set; }

        [DataMember]
        public string[] Result { get; set; }
    }
}
