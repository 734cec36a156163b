using ElriZa.Content.Models;
using System.Collections.Generic;
using System.Xml.Linq;

namespace ElriZa.Content.Repository
{
    /// <summary>Entities of one custom XML part, kept in a data store.</summary>
    public interface IRepository<T>
    {
        List<T> List();
        IDictionary<string, string> GetRootAttributes();
        string GetRootAttribute(string name);
        T GetSingleEntity();
        void Save(List<T> list, Dictionary<string, string> rootAttributes = null);
        void Save(T entity);
        void AddOrUpdate(T entity, string id, int position = -1);
        void Remove(params string[] ids);
        T Get(string id);
    }

    /// <summary>A document's custom XML parts, each found by the namespace of its root element.</summary>
    public interface IDataStore
    {
        XElement Get(string xmlNamespace);
        XElement GetById(XmlConfig config, string id);
        void Save(XmlConfig config, string customXml, bool forceReplacePart = false, IList<string> changedList = null);
        void AddOrUpdate(XmlConfig config, string id, string xml, int position = -1);
        void Remove(XmlConfig config, params string[] ids);
        void Add(XmlConfig config, string xml);
        void CreateOrUpdate(XmlConfig config, string xml);
        void CombineCustomXml(XmlConfig config, XElement precCustomXml);
        string ReadElementValue(XmlConfig config, string elementName);
        bool HasElements(string xmlNamespace);
        Dictionary<string, string> GetCustomXmls(ICollection<string> customParts, bool base64Encode = false);
        object GetCustomXmlPart(string xmlNamespace);
        void DeleteCustomXmlPart(string xmlNamespace);
    }

    /// <summary>Converts entities of type T to and from the XML of the part its config names.</summary>
    public interface IXmlConverter<T>
    {
        XmlConfig Config { get; set; }
        string xmlNamespace();
        string ToXml(IList<T> list, IDictionary<string, string> rootAttributes = null);
        string ToXml(T entity, string id = null, bool ommitXmlDeclaration = false);
        T ToModel(XElement element);
        T ToModel(string xml);
        List<T> ToListOfModel(XElement root);
        List<T> ToListOfModel(string xml);
        IDictionary<string, string> GetRootAttributes(string xml);
        string GetRootAttribute(string xml, string name);
    }
}
