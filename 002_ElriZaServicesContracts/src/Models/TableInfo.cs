/*
 * Pairs a table name with its XML as an XElement.
 */
namespace ElriZa.Services.Contracts.Models
{
    using System.Xml.Linq;

    public class TableInfo
    {
        public string TableName { get; set; }

        public XElement TableXML { get; set; }
    }
}
