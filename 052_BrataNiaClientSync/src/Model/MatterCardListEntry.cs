/*
 * Captures a matter card list entry's XML into read-only string fields once, in the constructor,
 * and exposes them as properties.
 */
using System.Xml.Linq;
using BrataNia.Common;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class MatterCardListEntry : UserData
    {
        /// <summary>
        /// Values are snapshotted here, so later edits to Data are not seen through these
        /// properties, unlike the model classes that read the XML on each access.
        /// </summary>
        public MatterCardListEntry(XElement data)
            : base(data)
        {
            _type = data.GetOptional<string>("Type");
            // Table_TableId is the only value read with Get; every other value uses GetOptional,
            // so those elements need not be present.
            _tableId = data.Get<string>("Table_TableId");
            _order = data.GetOptional<string>("Order");
            _default = data.GetOptional<string>("Default");
            _recordId = data.GetOptional<string>("RecordId");
            _revision = data.GetOptional<string>("Revision");
            _description = data.GetOptional<string>("Description");
            // Order and DisplaySequence stay as strings. A caller that sorts by them must parse
            // them first to get numeric order, because as text '10' sorts before '9'.
            _displaySequence = data.GetOptional<string>("DisplaySequence");
            _tableName = data.GetOptional<string>("TableName");
        }
        
        #region Fields

        private readonly string _type;
        private readonly string _tableId;
        private readonly string _order;
        private readonly string _default;
        private readonly string _recordId;
        private readonly string _revision;
        private readonly string _description;
        private readonly string _displaySequence;
        private readonly string _tableName;

        #endregion

        #region Properties

        public string Type
        {
            get { return _type; }
        }

        public string TableId
        {
            get { return _tableId; }
        }

        public string Order
        {
            get { return _order; }
        }

        public string Default
        {
            get { return _default; }
        }

        public string RecordId
        {
            get { return _recordId; }
        }

        public string Revision
        {
            get { return _revision; }
        }

        public string Description
        {
            get { return _description; }
        }

        public string DisplaySequence
        {
            get { return _displaySequence; }
        }

        public string TableName
        {
            get { return _tableName; }
        }

        #endregion
    }
}
