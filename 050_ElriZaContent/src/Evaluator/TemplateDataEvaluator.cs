using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Xml.XPath;
using static ElriZa.Content.Repository.XmlConverterFactory;

namespace ElriZa.Content.Evaluator
{
    /// <summary>
    /// Status is "ok" or "error"; on error, Error holds the message and Value is empty.
    /// </summary>
    public class TemplateDataEvaluationResult
    {
        public string Xpath { get; set; }

        public string Status { get; set; }

        public string Value { get; set; }

        public string Error { get; set; }
    }

    /// <summary>
    /// Reads single values from template data XML; the "ns0" prefix in an XPath maps to the
    /// template data namespace.
    /// </summary>
    public class TemplateDataEvaluator : ITemplateDataEvaluator
    {
        /// <summary>
        /// Evaluates Xpath from a source xml. return an object containing the value, error and status.
        /// </summary>
        /// <param name="templateDataXml">Source xml</param>
        /// <param name="xpath">The xpath string to evaluate in the source xml</param>
        public TemplateDataEvaluationResult EvaluateXpathWithValidation(string templateDataXml, string xpath)
        {
            // Xpath is set before the try block, so even an error result names the path that was
            // asked for.
            var result = new TemplateDataEvaluationResult() { Xpath = xpath };
            try
            {
                if (!string.IsNullOrWhiteSpace(templateDataXml))
                {
                    using (TextReader tr = new StringReader(templateDataXml))
                    {
                        // DTDs are ignored and no resolver is set, so external entities are not
                        // loaded.
                        XPathDocument xpathDoc = new XPathDocument(CreateSafeReader(tr));
                        XPathNavigator nav = xpathDoc.CreateNavigator();
                        XmlNamespaceManager nsManager = new XmlNamespaceManager(new NameTable());
                        nsManager.AddNamespace("ns0", LeapTemplateDataConfig.XmlNameSpace);
                        XPathNavigator nodeFound = nav.SelectSingleNode(xpath, nsManager);
                        string stringNode = string.Empty;
                        // A missing node still gives Status "ok" with an empty Value.
                        if (nodeFound != null)
                        {
                            // Check if the node has children. If the node has children it is a nested table
                            // which is the outer xml of the node.
                            if (nodeFound.HasChildren)
                            {
                                stringNode = nodeFound.OuterXml;
                            }
                            else
                                stringNode = nodeFound.Value;
                        }
                        result.Error = "";
                        result.Status = "ok";
                        result.Value = stringNode;
                    }
                }
                else
                {
                    result.Error = "No TemplateDataXml";
                    result.Status = "error";
                    result.Value = string.Empty;
                }
            }
            catch (Exception ex)
            {
                result.Error = ex.Message;
                result.Status = "error";
                result.Value = string.Empty;
            }
            return result;
        }

        /// <summary>
        /// Evaluates Xpath from a source xml.
        /// </summary>
        /// <param name="templateDataXml">Source xml</param>
        /// <param name="xpath">The xpath string to evaluate in the source xml</param>
        public string EvaluateXpath(string templateDataXml, string xpath)
        {
            // Same lookup as EvaluateXpathWithValidation, but every failure, including a missing
            // node or empty input, gives an empty string.
            try
            {
                if (!string.IsNullOrWhiteSpace(templateDataXml))
                {
                    using (TextReader tr = new StringReader(templateDataXml))
                    {
                        XPathDocument xpathDoc = new XPathDocument(CreateSafeReader(tr));
                        XPathNavigator nav = xpathDoc.CreateNavigator();
                        XmlNamespaceManager nsManager = new XmlNamespaceManager(new NameTable());
                        nsManager.AddNamespace("ns0", LeapTemplateDataConfig.XmlNameSpace);
                        XPathNavigator nodeFound = nav.SelectSingleNode(xpath, nsManager);
                        if (nodeFound != null)
                        {
                            // Check if the node has children. If the node has children it is a nested table
                            // which is the outer xml of the node.
                            if (nodeFound.HasChildren)
                            {
                                string stringNode = nodeFound.OuterXml;
                                return stringNode;
                            }

                            return nodeFound.Value;
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
            return string.Empty;
        }

        /// <summary>
        /// Evaluates a list of xml paths from a xml string.
        /// </summary>
        /// <param name="templateDataXml">The source xml for evaluation.</param>
        /// <param name="xpaths">The xml path to evaluate.</param>
        public Dictionary<string, string> EvaluateXpaths(string templateDataXml, IList<string> xpaths)
        {
            var ret = new Dictionary<string, string>();
            if (!string.IsNullOrWhiteSpace(templateDataXml))
            {
                using (TextReader tr = new StringReader(templateDataXml))
                {
                    XPathDocument xpathDoc = new XPathDocument(CreateSafeReader(tr));
                    XPathNavigator nav = xpathDoc.CreateNavigator();
                    XmlNamespaceManager nsManager = new XmlNamespaceManager(new NameTable());
                    nsManager.AddNamespace("ns0", LeapTemplateDataConfig.XmlNameSpace);
                    foreach (var xpath in xpaths)
                    {
                        // Duplicate paths are evaluated only once.
                        if (ret.ContainsKey(xpath))
                            continue;

                        XPathNavigator nodeFound = nav.SelectSingleNode(xpath, nsManager);
                        if (nodeFound != null)
                        {
                            // Check if the node has children. If the node has children it is a nested table
                            // which is the outer xml of the node.
                            string stringNode;
                            if (nodeFound.HasChildren)
                                stringNode = nodeFound.OuterXml;
                            else
                                stringNode = nodeFound.Value;
                            ret.Add(xpath, stringNode);
                        }
                        else
                            ret.Add(xpath, string.Empty);
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// No DTD processing and no external resolution.
        /// </summary>
        private static XmlReader CreateSafeReader(TextReader textReader)
        {
            var settings = new XmlReaderSettings
            {
                DtdProcessing = DtdProcessing.Ignore,
                XmlResolver = null
            };
            return XmlReader.Create(textReader, settings);
        }
    }
}
