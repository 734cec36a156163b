using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    /// <summary>
    /// Wraps a Word template element; TemplateId reads its Id child on every access.
    /// </summary>
    public class WordTemplate : BaseData<XElement>
    {
        public WordTemplate(XElement data) : base(data)
        {
        }

        public string TemplateId=> XmlHelper.Get<string>(Data, "Id");
    }
}
