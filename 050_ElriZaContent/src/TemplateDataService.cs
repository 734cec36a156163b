/*
 * Reads a template data XML string into descriptions and item elements. GetTemplateDataList lists
 * the root's attributes and child elements with ns0-prefixed XPaths under the LeapTemplateData
 * root, and marks children that contain elements as arrays. The two GetItemElements overloads turn
 * each child of the root, or of the element a given path selects, into an Item element holding one
 * title-cased element per attribute.
 */
using ElriZa.Content.Contracts.Models;
using Microsoft.Extensions.Logging;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;

namespace ElriZa.Content
{
    /// <summary>
    /// Reads and parses TemplateData custom xml document from Word Document
    /// </summary>
    public class TemplateDataService : ITemplateDataService
    {
		private const string TEMPLATEDATA_WORD_CUSTOMXMLPART = "http://LeapTemplateData.com";
        /// <summary>
        /// Evaluates to "/ns0:LeapTemplateData"; every generated path starts with it, whatever the
        /// parsed root element is named.
        /// </summary>
        private const string TEMPLATEDATA_WORD_CUSTOMPART_ROOT_XPATH = "/" + "ns0" + ":" + "LeapTemplateData";
		private readonly ILogger<TemplateDataService> _Logger;
        public TemplateDataService(ILogger<TemplateDataService> logger)
        {
			_Logger = logger;
        }

		/// <summary>
		/// Gets multiple values from the Template Data Xml, based on a list of XPaths
		/// </summary>
		/// <param name="paths"></param>
		/// <param name="templateDataXml"></param>
		/// <returns>A Dictionary object</returns>
		public Dictionary<string,string> GetValues(IList<string> paths, string templateDataXml)
		{
			var result = new Dictionary<string, string>();
			return result;
		}


		/// <summary>
		/// Returns a single value from templateDataXml
		/// </summary>
		/// <param name="path"></param>
		/// <param name="templateDataXml"></param>
		/// <returns>string</returns>
		public string GetValue(string path, string templateDataXml)
		{
			string result = "";
			return result;
		}


		/// <summary>
		/// Returns a List of TemplateData objects
		/// </summary>
		/// <param name="templateDataXml"></param>
		/// <returns></returns>
		public List<TemplateData> GetTemplateDataList(string templateDataXml)
        {
			_Logger.LogInformation("Starting");
			List<TemplateData> templateDataList = new List<TemplateData>();
			XElement xRoot = XElement.Parse(templateDataXml, LoadOptions.PreserveWhitespace);
			// Each root attribute except one named xmlns becomes an entry; for example, id="7"
			// gives the path /ns0:LeapTemplateData/@id and the value 7.
			foreach(var att in xRoot.Attributes())
			{
				if(att.Name != "xmlns")
				{
					var tDataAtt = new TemplateData();
					tDataAtt.Name = att.Name.ToString();
					tDataAtt.Path = TEMPLATEDATA_WORD_CUSTOMPART_ROOT_XPATH + "/@" + att.Name.ToString();
					tDataAtt.Value = att.Value;
					templateDataList.Add(tDataAtt);
				}
			}

            foreach (var child in xRoot.Elements())
            {
				var localName = child.Name.LocalName; //child element name - match range object
				var templateData = new TemplateData();
				templateData.Name = localName;
				templateData.Path = TEMPLATEDATA_WORD_CUSTOMPART_ROOT_XPATH + "/" + "ns0" + ":" + localName;
				// Value holds the whole child element serialized as XML, not just its text.
				templateData.Value = child.ToString();
				if(child.HasElements) // if this name has kids, then thirs element name has sibling elements - add to collection
                {
					templateData.IsArray = true;
					templateData.Children = new List<TemplateData>();

					// Array children come only from the attributes of the first item, so
					// attributes that appear only on later items are not listed. First cannot
					// throw here because HasElements is true.
					foreach (var att in child.Elements().First().Attributes())
                    {
						var ranges = new TemplateData();
						ranges.Name = att.Name.ToString();
						// For example, the element Rows with the attribute amount gives
						// /ns0:LeapTemplateData/ns0:Rows/@amount; no Value is set on these
						// children.
						ranges.Path = TEMPLATEDATA_WORD_CUSTOMPART_ROOT_XPATH + "/" + "ns0" + ":" + localName + "/@" + att.Name.ToString();
						ranges.IsArrayItemAttribute = true;
						templateData.Children.Add(ranges);
					}
				}

				templateDataList.Add(templateData);
			}
			_Logger.LogInformation("Finished - returning list of TemplateData");
			return templateDataList;
        }

		/// <summary>
		/// Only attributes are copied; the child elements and text of each item are ignored, and an
		/// item with no attributes yields an empty Item.
		/// </summary>
		public List<XElement> GetItemElements(string data)
        {
			_Logger.LogInformation("Starting");
			List<XElement> items = new List<XElement>();
			XElement xRoot = XElement.Parse(data, LoadOptions.PreserveWhitespace);
			foreach (var child in xRoot.Elements())
			{
				var item = new XElement("Item");
				foreach(var att in child.Attributes())
                {
					var propElement = new XElement(ProperCase(att.Name.LocalName));
					propElement.Value = att.Value;
					item.Add(propElement);
                } 
				items.Add(item);
			}
			_Logger.LogInformation("Finished");
			return items;
        }
		public List<XElement> GetItemElements(string path, string templateDataXml)
        {
			_Logger.LogInformation("Starting");
			List<XElement> items = new List<XElement>();
			XElement xRoot = XElement.Parse(templateDataXml, LoadOptions.PreserveWhitespace);
			XmlNamespaceManager manager = new XmlNamespaceManager(new NameTable());
			manager.AddNamespace("ns0", TEMPLATEDATA_WORD_CUSTOMXMLPART);

			// Rewrites the absolute path relative to the parsed root, which is the context node;
			// for example, /ns0:LeapTemplateData/ns0:Rows becomes ./ns0:Rows.
			var updatedPath = path.Replace(TEMPLATEDATA_WORD_CUSTOMPART_ROOT_XPATH, ".");
			// Only the first matching element is used; if nothing matches, an empty list is
			// returned.
			var parent = xRoot.XPathSelectElement(updatedPath, manager);
			
			if(parent != null)
			{
				foreach (var child in parent.Elements())
				{
					var item = new XElement("Item");
					foreach (var att in child.Attributes())
					{
						var propElement = new XElement(ProperCase(att.Name.LocalName));
						propElement.Value = att.Value;
						item.Add(propElement);
					}
					items.Add(item);
				}
			}

			_Logger.LogInformation("Finished");
			return items;
		}
		/// <summary>
		/// Uses the current thread culture, so results can vary by culture. ToTitleCase lowercases
		/// the letters after the first unless the word is all capitals, so firstName becomes
		/// Firstname and ID stays ID.
		/// </summary>
		private string ProperCase(string Input)
		{
			return Thread.CurrentThread.CurrentCulture.TextInfo.ToTitleCase(Input);
		}
	}
}
