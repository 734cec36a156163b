using System.Xml.Linq;

namespace BrataNia.Client.Sync.Model
{
    /// <summary>
    /// The Infotrack mapping of the admin data package; its Request element is what gets stored.
    /// </summary>
    public class InfotrackMapping : BaseData<XElement>
    {
        public InfotrackMapping(XElement mappingXml) : base(mappingXml)
        {
        }
    }

    /// <summary>
    /// The BLFL mapping of the admin data package, stored as it comes.
    /// </summary>
    public class BLFLMapping : BaseData<XElement>
    {
        public BLFLMapping(XElement mappingXml) : base(mappingXml)
        {
        }
    }

    /// <summary>
    /// A row of the TableUpdate table: the name of a table whose data changed.
    /// </summary>
    public class TableEntry : IKeyedData<string>
    {
        public TableEntry(string tableName)
        {
            TableName = tableName;
        }

        public string TableName { get; }

        public string GetKey()
        {
            return TableName;
        }
    }
}
