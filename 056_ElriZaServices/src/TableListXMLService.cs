/*
 * Loads and caches the table list XML file and, when content development is enabled, overlays it
 * with shadow table files from a "Tables" subfolder. GetTableListXML reloads only when nothing is
 * cached or the file's last write time differs from the one stored at the previous load; otherwise
 * it returns the same XElement instance. AddShadowTables swaps a listed table for a rebuilt copy
 * of a shadow file only when the shadow is not marked deleted and its version matches. The version
 * helpers read a Version child first and fall back to a Version attribute.
 */
using ElriZa.Services.Contracts;
using ElriZa.Services.Extensions;
using ElriZa.Services.Logging;
using ElriZa.Services.Utils;
using System;
using System.IO;
using System.Linq;
using System.Security;
using System.Xml.Linq;

namespace ElriZa.Services
{
    public class TableListXMLService : ITableListXMLService
    {
        private readonly ILeapPathService _leapPathService;
        private readonly ILogger _logger;
        /// <summary>
        /// Cached document shared by every caller. Shadow changes are applied to it in place, so
        /// callers see the merged list until the next reload.
        /// </summary>
        private XElement _listXML;
        /// <summary>
        /// Write time of the file when _listXML was loaded. It is compared for inequality, so a
        /// file set back to an older time also causes a reload.
        /// </summary>
        private DateTime _lastListChange;

        public TableListXMLService(ILeapPathService leapPathService)
        {
            _logger = LoggerFactory.Create<TableListXMLService>();
            _leapPathService = leapPathService;
        }

        public XElement GetTableListXML(bool ContentDevelopmentEnabled)
        {
            var fileInfo = new FileInfo(_leapPathService.TableListXMLPath);
            if (_listXML == null || _lastListChange != fileInfo.LastWriteTime)
            {
                // The shadow overlay runs only right after a reload, so it is applied once per
                // load of the file.
                _listXML = XMLUtil.LoadXMLFile(fileInfo.FullName);
                if (ContentDevelopmentEnabled)
                {
                    AddShadowTables();
                }

                // If the load or overlay throws before this line, the stored time stays old and
                // the next call reloads.
                _lastListChange = fileInfo.LastWriteTime;
            }

            return _listXML;
        }

        private void AddShadowTables()
        {
            var folderPath = Path.Combine(_leapPathService.ShadowXMLFolderPath, "Tables");

            if (!Directory.Exists(folderPath))
            {
                return;
            }

            // The extension check ignores case, so "a.XML" and "a.xml" are both read.
            var filePaths = Directory.GetFiles(folderPath)
                .Where(s => Path.GetExtension(s).ToLower() == ".xml")
                .ToArray();

            foreach (var filePath in filePaths)
            {
                // Each file has its own try, so a broken shadow file is logged and the remaining
                // files are still processed.
                try
                {
                    var shadowTableElement = XMLUtil.LoadXMLFile(filePath);
                    if (shadowTableElement != null)
                    {
                        var deleteCodeElement = shadowTableElement.Element("DeleteCode");
                        //don't add shadow tables with delete code
                        if (deleteCodeElement != null && deleteCodeElement.Value == "0")
                        {
                            var tableId = shadowTableElement.Element("TableId").Value;
                            // Only shadows for tables already in the list are used; a shadow with
                            // an unknown TableId is skipped. A listed table with no TableId child
                            // throws and skips this file.
                            var listTableElement = _listXML.Elements().Where(l => l.Element("TableId").Value == tableId).FirstOrDefault();
                            if (listTableElement != null)
                            {
                                // Values are escaped before insertion, so markup characters in
                                // them are kept as text.
                                var shadowTableElementNew = XElement.Parse($@"<Table Version=""{SecurityElement.Escape(shadowTableElement.Attribute("Version")?.Value)}"" ClassName=""{SecurityElement.Escape(shadowTableElement.Attribute("ClassName")?.Value)}"" JsFile=""{SecurityElement.Escape(shadowTableElement.Attribute("JsFile")?.Value)}"">
                                                   <TableId>{SecurityElement.Escape(tableId)}</TableId>
                                                   <Name>{SecurityElement.Escape(shadowTableElement.Element("Name")?.Value)}</Name>
                                                   <DocName>{SecurityElement.Escape(shadowTableElement.Element("DocName")?.Value)}</DocName>
                                                   <JSName>{SecurityElement.Escape(shadowTableElement.Element("JSName")?.Value)}</JSName>
                                                   <BasedOnCard>{SecurityElement.Escape(shadowTableElement.Element("BasedOnCard")?.Value)}</BasedOnCard>
                                                   <LegalRates>{SecurityElement.Escape(shadowTableElement.Element("LegalRates")?.Value)}</LegalRates>
                                                   <Singleton>{SecurityElement.Escape(shadowTableElement.Element("Singleton")?.Value)}</Singleton>
                                                   <ContentApp>{SecurityElement.Escape(shadowTableElement.Element("ContentApp")?.Value)}</ContentApp>
                                                   <DeleteCode>{SecurityElement.Escape(shadowTableElement.Element("DeleteCode")?.Value)}</DeleteCode>
                                                   <DeleteDescription>{SecurityElement.Escape(shadowTableElement.Element("DeleteDescription")?.Value)}</DeleteDescription>
                                                   <JSCalc>{SecurityElement.Escape(shadowTableElement.Element("JSCalc")?.Value)}</JSCalc>
                                                   <Version>{SecurityElement.Escape(shadowTableElement.Element("Version")?.Value)}</Version>
                                                   <APITable>{SecurityElement.Escape(shadowTableElement.Element("APITable")?.Value)}</APITable>
                                                   <TableType>{SecurityElement.Escape(shadowTableElement.Element("TableType")?.Value)}</TableType>
                                                   <ApiSchema>{SecurityElement.Escape(shadowTableElement.Element("ApiSchema")?.Value)}</ApiSchema>
                                                  </Table>");

                                // The rebuilt element keeps only the attributes and children named
                                // above, with a missing one left empty. It replaces the listed
                                // table only when the versions match.
                                if (VersionIsUpToDate(shadowTableElementNew, listTableElement))
                                {
                                    // The listed element is removed and the shadow appended, so
                                    // the replaced table moves to the end of the list.
                                    listTableElement.Remove();
                                    _listXML.Add(shadowTableElementNew);
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    _logger.Error(ex);
                }
            }
        }

        /// <summary>
        /// The comparison reached from here is exact string equality. "12" and "12" match, while
        /// "13" and "12" do not. Both versions must be non-empty and numeric, or the result is
        /// false.
        /// </summary>
        public bool VersionIsUpToDate(XElement TableXml, XElement ListTableXml, bool ContentDevelopmentEnabled = true)
        {
            return VersionIsUpToDate(XmlVersion(TableXml), XmlVersion(ListTableXml));
        }

        /// <summary>
        /// A Version child with text wins. An empty or missing child falls back to the attribute,
        /// which can be null.
        /// </summary>
        private string XmlVersion(XElement xml)
        {
            if (!string.IsNullOrEmpty(xml.Element("Version")?.Value))
            {
                return xml.Element("Version")?.Value;
            }
            return xml.Attribute("Version")?.Value;
        }

        private bool CanCheckVersion(string TableXmlVersion, string ListTableXmlVersion)
        {
            return !string.IsNullOrEmpty(TableXmlVersion) && !string.IsNullOrEmpty(ListTableXmlVersion)
                && TableXmlVersion.IsNumeric() && ListTableXmlVersion.IsNumeric();
        }

        private bool VersionIsUpToDate(string TableXmlVersion, string ListTableXmlVersion, bool contentDevelopmentEnabled = true)
        {
            if (CanCheckVersion(TableXmlVersion, ListTableXmlVersion))
            {
                if (!contentDevelopmentEnabled)
                {
                    // Numeric comparison: "13" against "12" passes, and so does "012" against
                    // "12".
                    return long.Parse(TableXmlVersion) >= long.Parse(ListTableXmlVersion);
                }
                return TableXmlVersion.Equals(ListTableXmlVersion);
            }
            return false;
        }
    }
}
