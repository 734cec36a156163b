/*
 * Streams an XML file and hands back, one at a time, each element whose local name is in a given
 * set, without loading the whole document. Read opens an XmlReader on its first call, scans
 * forward, and for each match parses the outer XML into an XElement, stores it as Current and
 * raises ElementRead. Dispose closes the underlying reader.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml;
using System.Xml.Linq;

namespace BrataNia.Common.Xml
{
    public class XElementReader : IDisposable
    {
        public XElementReader(string xmlfile, string elementName)
        {
            Arguments.EnsureNotNullOrEmpty(xmlfile, "xml file can not be null or emtpy.");
            Arguments.EnsureNotNullOrEmpty(elementName, "element name can not be null or empty.");
            _xmlfile = xmlfile;
            _elementNames = new List<string>{elementName};
        }

        public XElementReader(string xmlfile, params string[] elementNames)
        {
            Arguments.EnsureNotNullOrEmpty(xmlfile, "xml file can not be null or emtpy.");
            Arguments.EnsureNotNull(elementNames, "element name can not be null or empty.");
            _xmlfile = xmlfile;
            _elementNames = new List<string>(elementNames);
        }

        public delegate EventHandler<NamedXElementEventArgs> ElementReadHandler(object sender, NamedXElementEventArgs e);

        public event ElementReadHandler ElementRead;

        public bool Read()
        {
            if (_innerReader == null)
                _innerReader = OpenReader();

            // The do-while checks the current node before advancing. ReadOuterXml leaves the
            // reader on the node after the match, so a matching sibling right behind it is not
            // skipped, and on the first call the reader's initial None node simply falls through
            // to Read.
            do
            {
                if (_innerReader.NodeType == XmlNodeType.Element &&
                    _elementNames.Contains(_innerReader.LocalName))
                {
                    // ReadOuterXml consumes the whole element, so matching elements nested inside
                    // it come back only as part of this one.
                    var xml = XElement.Parse(_innerReader.ReadOuterXml());
                    Current = xml;
                    OnElementRead(xml);
                    return true;
                }
            } while (_innerReader.Read());
            // End of file reached; later calls keep returning false.
            return false;
        }

        /// <summary>
        /// Retries after a 200 ms pause on any IOException except FileNotFoundException. The count
        /// reaches 1 on the first attempt, so the sixth call throws MaxTryReachedException after
        /// five failures.
        /// </summary>
        private XmlReader OpenReader(int tryCount = 0)
        {
            try
            {
                tryCount++;
                if(tryCount > 5)
                    throw new MaxTryReachedException();
                return _innerReader = XmlReader.Create(_xmlfile);
            }
            catch (FileNotFoundException)
            {
                throw;
            }
            catch (IOException)
            {
                Thread.Sleep(200);
                return OpenReader(tryCount);
            }
        }

        public XElement Current { get; private set; }

        protected virtual void OnElementRead(XElement e)
        {
            if (ElementRead != null)
                ElementRead(this, new NamedXElementEventArgs(e));
        }

        public void Dispose()
        {
            if (_disposed)
                return;
            if (_innerReader != null)
                _innerReader.Close();
            _disposed = true;
        }

        private readonly string _xmlfile;
        private XmlReader _innerReader;
        private readonly IList<string> _elementNames;
        private bool _disposed;
    }

    public class NamedXElementEventArgs : EventArgs
    {
        public NamedXElementEventArgs(XElement e)
        {
            NamedElement = e;
        }

        public XElement NamedElement { get; private set; }
    }
}
