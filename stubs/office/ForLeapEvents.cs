// Stand-in for Office's custom XML parts (Microsoft.Office.Core): what a web add-in's Office.js call
// CustomXmlNode.setXmlAsync does to a node, so the add-in's other side can write into a part.
using System.Xml;

namespace Microsoft.Office.Core
{
    public partial class CustomXMLNode
    {
        /// <summary>Replaces this node (the root too) with the given XML and raises NodeAfterReplace.</summary>
        public CustomXMLNode SetXml(string XML)
        {
            var fragment = new XmlDocument();
            fragment.LoadXml(XML);
            var node = Node.OwnerDocument.ImportNode(fragment.DocumentElement, true);
            Node.ParentNode.ReplaceChild(node, Node);
            _part.RaiseReplace(Node, node);
            return _part.Wrap(node);
        }
    }
}
