/*
 * Pairs a query result element with the request Guid it belongs to. The id is set once in the
 * constructor.
 */
using System;
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Model
{
    public class QueryResultData : LeapData
    {
        #region Constructors

        public QueryResultData(Guid requestId, XElement resultXml)
            : base(resultXml)
        {
            RequestId = requestId;
        }

        #endregion

        public Guid RequestId { get; private set; }
    }
}
