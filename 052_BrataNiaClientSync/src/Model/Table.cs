/*
 * Wraps a table definition element keyed by its TableId child, exposing its fields and any
 * embedded JavaScript. The JsFile attribute signals whether script is present.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    public class Table : KeyedLeapData<string>
    {
        public Table(XElement tableXml) : base(tableXml)
        {
        }


        public override string GetKey()
        {
            return XmlHelper.Get<string>(Data, "TableId");
        }


        public string JsFile => XmlHelper.GetAttrOptional<string>(Data, "JsFile");

        public void RemoveJsCode()
        {
            XmlHelper.Find(Data, "JS").Remove();
        }

        public string GetJavascriptCode()
        {
            // When JsFile is blank, no JS element is read and an empty string is returned.
            // Otherwise the JS child holds Base64 text, which is decoded as UTF-8.
            if (string.IsNullOrWhiteSpace(JsFile))
            {
                return string.Empty;
            }

            string base64 = XmlHelper.Get<string>(Data, "JS");
            byte[] data = System.Convert.FromBase64String(base64);
            return Encoding.UTF8.GetString(data);
        }

        public string TableId => GetKey();

        /// <summary>
        /// The sequence is evaluated anew on each enumeration, wrapping each Fields/Field element
        /// in a new Field.
        /// </summary>
        public IEnumerable<Field> Fields => XmlHelper.FindMany(Data, "Fields/Field").Select(f => new Field(f));
    }
}
