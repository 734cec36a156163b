/*
 * Wraps one search order record keyed by its integer OrderId. OrderId and MatterId are cached
 * after their first read.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class SearchOrder : UserData<int>
    {
        private Guid? _matterId;
        private int? _orderId;

        public SearchOrder(XElement data)
            : base(data)
        {
        }

        public override int GetKey()
        {
            return XmlHelper.Get<int>(Data, "OrderId");
        }


        #region Properties

        /// <summary>
        /// The first read stores the value in _orderId, so later edits to Data are not seen here,
        /// while SequenceNumber and Status reread Data on every call.
        /// </summary>
        public int OrderId => _orderId ?? (_orderId = GetKey()).Value;

        public Guid MatterId => _matterId ?? (_matterId = XmlHelper.Get<Guid>(Data, "MatterId")).Value;

        public long? SequenceNumber()
        {
            return XmlHelper.GetOptional<long?>(Data, "SequenceNumber");
        }

        public string FileName { get; set; }

        /// <summary>
        /// A null result becomes an empty string, so callers can compare without null checks.
        /// </summary>
        public string Status => XmlHelper.GetOptional<string>(Data, "Status") ?? string.Empty;

        #endregion
    }
}
