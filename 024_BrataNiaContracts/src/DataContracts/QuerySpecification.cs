/*
 * Describes a query by name and firm as a list of parameter groups. Each group holds parameters
 * that carry a name, a value, a comparison operator and a combination operator, and the group has
 * its own combination operator.
 */
using System.Collections.Generic;
using System.Runtime.Serialization;

namespace BrataNia.Contracts.DataContracts
{
    [DataContract]
    public class QuerySpecification
    {
        /// <summary>
        /// The list starts empty for objects built in code. DataContractSerializer does not run
        /// constructors, so a received object whose list element is absent keeps a null list.
        /// </summary>
        public QuerySpecification()
        {
            ParameterGroups = new List<QueryParamGroup>();
        }

        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public System.Guid FirmId { get; set; }

        [DataMember]
        public IList<QueryParamGroup> ParameterGroups { get; set; }
    }

    [DataContract]
    public class QueryParamGroup
    {
        /// <summary>
        /// Same rule as above: ParamList can still be null after deserialization.
        /// </summary>
        public QueryParamGroup()
        {
            ParamList = new List<QueryParam>();
        }

        [DataMember]
        public IList<QueryParam> ParamList { get; set; } 

        [DataMember]
        public QueryCombinationOperator Combination { get; set; }
    }

    [DataContract]
    public class QueryParam
    {
        [DataMember]
        public string Name { get; set; }

        [DataMember]
        public string Value { get; set; }

        [DataMember]
        public QueryComparisonOperator Comparison { get; set; }

        [DataMember]
        public QueryCombinationOperator Combination { get; set; }
    }
}
