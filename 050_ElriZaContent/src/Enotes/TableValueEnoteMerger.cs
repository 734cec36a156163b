/*
 * Merges eNote data into a table value's XML by finding the eNote table at the same path under
 * LeapTemplateData/eNotes. The caller supplies the navigator and namespace manager, and the
 * manager must map the ns0 prefix used in these XPaths. ShouldMergeWithEnotes says whether merging
 * applies, while Merge returns the table XML unchanged when no eNote table with children exists at
 * the derived path.
 */
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;

namespace ElriZa.Content.Enotes
{
    public class TableValueEnoteMerger
    {
        private const string TEMPLATEDATA_ROOT_XPATH = @"/ns0:LeapTemplateData[1]";
        private XPathNavigator _navigator;
        private XmlNamespaceManager _nsManager;

        public TableValueEnoteMerger(XPathNavigator navigator, XmlNamespaceManager nsManager)
        {
            _navigator = navigator;
            _nsManager = nsManager;
        }

        public bool ShouldMergeWithEnotes(string xpath)
        {
            // The check is a case-sensitive substring test, so any path that contains "eNotes"
            // anywhere is excluded.
            return TemplateDataHasEnotes() && !xpath.Contains("eNotes");
        }

        private bool TemplateDataHasEnotes()
        {
            bool hasEnotes = false;

            var enotesXPath = TEMPLATEDATA_ROOT_XPATH + "/ns0:eNotes";
            XPathNavigator enotesNav = _navigator.SelectSingleNode(enotesXPath, _nsManager);
            // An eNotes element that exists but has no children counts as no eNotes.
            if (enotesNav != null && enotesNav.HasChildren)
            {
                hasEnotes = true;
            }

            return hasEnotes;
        }

        public string Merge(string tableValueXpath, string tableValueXml)
        {
            var result = tableValueXml;
            var enoteTableXml = GetEnoteTableXml(tableValueXpath);
            if (string.IsNullOrEmpty(enoteTableXml))
                return result;

            result = MergeTableValueWithEnoteTable(tableValueXml, enoteTableXml);

            return result;
        }

        private string MergeTableValueWithEnoteTable(string tableValueXml, string enoteTableXml)
        {
            EnoteTableParser enoteParser = new EnoteTableParser();
            var enoteRows = enoteParser.Parse(enoteTableXml);
            XElement elem = XElement.Parse(tableValueXml);
            // Passes the parsed table element and the eNote rows to TemplateDataEnoteTableMerger,
            // then returns the element's XML after that call.
            TemplateDataEnoteTableMerger.MergeTableValueWithEnoteTable(elem, enoteRows);
            return elem.ToString();
        }

        private string GetEnoteTableXml(string tableValueXpath)
        {
            string resultXml = string.Empty;
            var enoteXPath = ConvertToEnotesXPath(tableValueXpath);
            XPathNavigator enotesNav = _navigator.SelectSingleNode(enoteXPath, _nsManager);

            if (enotesNav != null && enotesNav.HasChildren)
            {
                // OuterXml includes the eNote table element's own tag, which the parser treats as
                // the root whose children are rows.
                resultXml = enotesNav.OuterXml;
            }

            return resultXml;
        }

        private string ConvertToEnotesXPath(string xpath)
        {
            // Example: "/ns0:LeapTemplateData[1]/ns0:Parties" becomes
            // "/ns0:LeapTemplateData[1]/ns0:eNotes/ns0:Parties"; a path without that root prefix
            // stays unchanged.
            return xpath.Replace(TEMPLATEDATA_ROOT_XPATH, @"/ns0:LeapTemplateData[1]/ns0:eNotes");
        }
    }
}
