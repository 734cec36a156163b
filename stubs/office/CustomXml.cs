// Stand-in for Office's custom XML parts (Microsoft.Office.Core CustomXMLParts/Part/Node): the XML is held in
// memory (System.Xml) and XPath runs over it; only the members the parts call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml;

namespace Microsoft.Office.Core
{
    public enum MsoCustomXMLNodeType
    {
        msoCustomXMLNodeElement = 1,
        msoCustomXMLNodeAttribute = 2,
        msoCustomXMLNodeText = 3
    }

    public delegate void _CustomXMLPartEvents_NodeAfterReplaceEventHandler(CustomXMLNode OldNode, CustomXMLNode NewNode, bool InUndoRedo);

    /// <summary>The parts of one document (1-based, indexed by number or id).</summary>
    public partial class CustomXMLParts : IEnumerable
    {
        internal readonly List<CustomXMLPart> Items;
        private readonly bool _owner;

        public CustomXMLParts() { Items = new List<CustomXMLPart>(); _owner = true; }
        private CustomXMLParts(IEnumerable<CustomXMLPart> items) { Items = items.ToList(); }

        /// <summary>Raised when a part is added or deleted, so a host can rebind what maps to it.</summary>
        public event Action<CustomXMLPart> Changed;

        public int Count => Items.Count;

        public CustomXMLPart this[object index]
        {
            get
            {
                if (index is string id) return Items.FirstOrDefault(p => p.Id == id);
                return Items[Convert.ToInt32(index) - 1];
            }
        }

        public CustomXMLPart Add(string XML = "", object SchemaCollection = null)
        {
            if (!_owner) throw new InvalidOperationException("A selection of parts takes no new part.");
            var part = new CustomXMLPart(this);
            if (!string.IsNullOrEmpty(XML)) part.Xml.LoadXml(XML);
            Items.Add(part);
            OnChanged(part); // once, when it is in the collection, so that mappings can find it
            return part;
        }

        public CustomXMLParts SelectByNamespace(string NamespaceURI) =>
            new CustomXMLParts(Items.Where(p => p.NamespaceURI == NamespaceURI));

        internal void Remove(CustomXMLPart part) { Items.Remove(part); }
        internal void OnChanged(CustomXMLPart part) => Changed?.Invoke(part);

        public IEnumerator GetEnumerator() => Items.ToList().GetEnumerator();
    }

    public partial class CustomXMLPart
    {
        private readonly CustomXMLParts _parts;
        internal XmlDocument Xml = new XmlDocument();

        internal CustomXMLPart(CustomXMLParts parts)
        {
            _parts = parts;
            Id = "{" + Guid.NewGuid().ToString().ToUpperInvariant() + "}";
            NamespaceManager = new CustomXMLPrefixMappings(this);
        }

        public string Id { get; }
        internal CustomXMLParts Parts => _parts;
        public bool BuiltIn => false;
        internal CustomXMLPrefixMappings NamespaceManager { get; }

        public event _CustomXMLPartEvents_NodeAfterReplaceEventHandler NodeAfterReplace;

        public string XML => Xml.DocumentElement == null ? "" : Xml.OuterXml;
        public string NamespaceURI => Xml.DocumentElement?.NamespaceURI ?? "";
        public CustomXMLNode DocumentElement => Wrap(Xml.DocumentElement);

        public bool LoadXML(string XML)
        {
            Xml = new XmlDocument();
            Xml.LoadXml(XML);
            _parts.OnChanged(this);
            return true;
        }

        public bool Load(string FilePath) => LoadXML(System.IO.File.ReadAllText(FilePath));

        public void Delete()
        {
            _parts.Remove(this);
            _parts.OnChanged(this);
        }

        public CustomXMLNode SelectSingleNode(string XPath) => Wrap(Xml.SelectSingleNode(XPath, NamespaceManager.Resolver()));

        public CustomXMLNodes SelectNodes(string XPath) => new CustomXMLNodes(this, Xml.SelectNodes(XPath, NamespaceManager.Resolver()));

        public void AddNode(CustomXMLNode Parent, string Name = "", string NamespaceURI = "", object NextSibling = null,
            MsoCustomXMLNodeType NodeType = MsoCustomXMLNodeType.msoCustomXMLNodeElement, string NodeValue = "")
        {
            var parent = (XmlElement)Parent.Node;
            XmlNode node;
            if (NodeType == MsoCustomXMLNodeType.msoCustomXMLNodeAttribute)
            {
                var attr = Xml.CreateAttribute(Name, NamespaceURI);
                attr.Value = NodeValue;
                parent.Attributes.Append(attr);
                node = attr;
            }
            else
            {
                node = NodeType == MsoCustomXMLNodeType.msoCustomXMLNodeText ? Xml.CreateTextNode(NodeValue) : (XmlNode)Xml.CreateElement(Name, NamespaceURI);
                if (NodeType == MsoCustomXMLNodeType.msoCustomXMLNodeElement && !string.IsNullOrEmpty(NodeValue)) node.InnerText = NodeValue;
                if (NextSibling is CustomXMLNode next) parent.InsertBefore(node, next.Node); else parent.AppendChild(node);
            }
            RaiseInsert(node);
        }

        internal CustomXMLNode Wrap(XmlNode node) => node == null ? null : new CustomXMLNode(this, node);

        internal void RaiseInsert(XmlNode node) => _parts.OnChanged(this);
        internal void RaiseDelete() => _parts.OnChanged(this);
        internal void RaiseReplace(XmlNode oldNode, XmlNode newNode) { NodeAfterReplace?.Invoke(Wrap(oldNode), Wrap(newNode), false); _parts.OnChanged(this); }
    }

    public partial class CustomXMLNode
    {
        internal readonly XmlNode Node;
        private readonly CustomXMLPart _part;

        internal CustomXMLNode(CustomXMLPart part, XmlNode node) { _part = part; Node = node; }

        public string BaseName => Node.LocalName;
        public string NamespaceURI => Node.NamespaceURI;
        public string XML => Node.OuterXml;
        public string XPath => BuildXPath(Node);
        public MsoCustomXMLNodeType NodeType => (MsoCustomXMLNodeType)(int)Node.NodeType;
        public CustomXMLNode ParentNode => _part.Wrap(Node is XmlAttribute a ? a.OwnerElement : Node.ParentNode is XmlDocument ? null : Node.ParentNode);
        public CustomXMLNode FirstChild => _part.Wrap(Node.FirstChild);
        public bool HasChildNodes() => Node.HasChildNodes;
        public CustomXMLNodes ChildNodes => new CustomXMLNodes(_part, Node.ChildNodes);
        public CustomXMLNodes Attributes => new CustomXMLNodes(_part, Node.Attributes?.Cast<XmlNode>() ?? Enumerable.Empty<XmlNode>());

        public string Text
        {
            get => Node.InnerText;
            set
            {
                Node.InnerText = value;
                _part.RaiseReplace(Node, Node);
            }
        }

        public string NodeValue
        {
            get => Node is XmlElement ? Node.InnerText : Node.Value;
            set => Text = value;
        }

        public CustomXMLNode SelectSingleNode(string XPath) => _part.Wrap(Node.SelectSingleNode(XPath, _part.NamespaceManager.Resolver()));
        public CustomXMLNodes SelectNodes(string XPath) => new CustomXMLNodes(_part, Node.SelectNodes(XPath, _part.NamespaceManager.Resolver()));

        public void Delete()
        {
            if (Node is XmlAttribute attr)
            {
                var owner = attr.OwnerElement;
                owner.Attributes.Remove(attr);
                _part.RaiseDelete();
                return;
            }
            var parent = Node.ParentNode;
            var next = Node.NextSibling;
            parent.RemoveChild(Node);
            _part.RaiseDelete();
        }

        public void AppendChildNode(string Name = "", string NamespaceURI = "", MsoCustomXMLNodeType NodeType = MsoCustomXMLNodeType.msoCustomXMLNodeElement, string NodeValue = "") =>
            _part.AddNode(this, Name, NamespaceURI, null, NodeType, NodeValue);

        public void AppendChildSubtree(string XML)
        {
            var node = Import(XML);
            Node.AppendChild(node);
            _part.RaiseInsert(node);
        }

        public void ReplaceChildSubtree(string XML, CustomXMLNode OldNode)
        {
            var node = Import(XML);
            Node.ReplaceChild(node, OldNode.Node);
            _part.RaiseReplace(OldNode.Node, node);
        }

        public void ReplaceChildNode(CustomXMLNode OldNode, string Name = "", string NamespaceURI = "", MsoCustomXMLNodeType NodeType = MsoCustomXMLNodeType.msoCustomXMLNodeElement, string NodeValue = "")
        {
            var doc = Node.OwnerDocument;
            XmlNode node = NodeType == MsoCustomXMLNodeType.msoCustomXMLNodeText ? doc.CreateTextNode(NodeValue) : (XmlNode)doc.CreateElement(Name, NamespaceURI);
            if (node is XmlElement && !string.IsNullOrEmpty(NodeValue)) node.InnerText = NodeValue;
            Node.ReplaceChild(node, OldNode.Node);
            _part.RaiseReplace(OldNode.Node, node);
        }

        private XmlNode Import(string xml)
        {
            var fragment = new XmlDocument();
            fragment.LoadXml(xml);
            return Node.OwnerDocument.ImportNode(fragment.DocumentElement, true);
        }

        private static string BuildXPath(XmlNode node)
        {
            if (node is XmlAttribute a) return BuildXPath(a.OwnerElement) + "/@" + a.Name;
            if (node == null || node is XmlDocument) return "";
            int index = 1;
            for (var s = node.PreviousSibling; s != null; s = s.PreviousSibling)
                if (s.Name == node.Name) index++;
            return BuildXPath(node.ParentNode) + "/" + node.Name + "[" + index + "]";
        }
    }

    public partial class CustomXMLNodes : IEnumerable
    {
        private readonly List<CustomXMLNode> _nodes;

        internal CustomXMLNodes(CustomXMLPart part, IEnumerable nodes) =>
            _nodes = nodes.Cast<XmlNode>().Select(part.Wrap).ToList();

        public int Count => _nodes.Count;
        public CustomXMLNode this[int Index] => _nodes[Index - 1];
        public IEnumerator GetEnumerator() => _nodes.GetEnumerator();
    }

    /// <summary>Prefixes for XPath: those the code adds, then those declared in the part, default namespaces as ns0, ns1, ….</summary>
    public partial class CustomXMLPrefixMappings
    {
        private readonly CustomXMLPart _part;
        private readonly Dictionary<string, string> _added = new Dictionary<string, string>();

        internal CustomXMLPrefixMappings(CustomXMLPart part) { _part = part; }

        public void AddNamespace(string Prefix, string NamespaceURI) => _added[Prefix] = NamespaceURI;

        internal XmlNamespaceManager Resolver(string extraPrefixes = null)
        {
            var manager = new XmlNamespaceManager(_part.Xml.NameTable);
            var defaults = new List<string>();
            foreach (XmlElement e in _part.Xml.SelectNodes("//*"))
            {
                if (e.Prefix == "" && e.NamespaceURI != "" && !defaults.Contains(e.NamespaceURI)) defaults.Add(e.NamespaceURI);
                foreach (XmlAttribute n in e.Attributes)
                    if (n.Prefix == "xmlns" && manager.LookupNamespace(n.LocalName) == null) manager.AddNamespace(n.LocalName, n.Value);
            }
            for (int i = 0; i < defaults.Count; i++)
                if (manager.LookupNamespace("ns" + i) == null) manager.AddNamespace("ns" + i, defaults[i]);
            foreach (var kv in _added) manager.AddNamespace(kv.Key, kv.Value);
            foreach (var kv in ParsePrefixes(extraPrefixes)) manager.AddNamespace(kv.Key, kv.Value);
            return manager;
        }

        /// <summary>Reads a prefix list written as "xmlns:ns0='uri' xmlns:ns1='uri'".</summary>
        internal static IEnumerable<KeyValuePair<string, string>> ParsePrefixes(string prefixes)
        {
            if (string.IsNullOrWhiteSpace(prefixes)) yield break;
            foreach (System.Text.RegularExpressions.Match m in System.Text.RegularExpressions.Regex.Matches(prefixes, @"xmlns:(\w+)\s*=\s*['""]([^'""]*)['""]"))
                yield return new KeyValuePair<string, string>(m.Groups[1].Value, m.Groups[2].Value);
        }
    }
}
