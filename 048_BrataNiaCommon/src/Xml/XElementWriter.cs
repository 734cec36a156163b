/*
 * Writes a file made of one root element with XElements appended one by one as its children.
 * Create opens the file exclusively, overwriting any existing one, and writes the root start tag;
 * Write adds children; Dispose writes the end tag, flushes and closes the file, so the file is
 * incomplete until Dispose runs.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Linq;

namespace BrataNia.Common.Xml
{
    public class XElementWriter : IDisposable
    {
        public static XElementWriter Create(string name, string fileName)
        {
            var xw = new XElementWriter(name, fileName);
            var stream = File.Open(xw._fileName, FileMode.Create, FileAccess.Write, FileShare.None);
            xw._writer = new XmlTextWriter(stream, Encoding.UTF8);
            xw._writer.WriteStartElement(xw._name);
            return xw;
        }

        private XElementWriter(string name, string fileName)
        {
            _name = name;
            _fileName = fileName;
        }

        public void Write(XElement xml)
        {
            if (_writer == null)
                throw new InvalidOperationException("Can not write to closed writer, call Open first");
            // WriteNode copies the element with its attributes and descendants; false means
            // default attributes are not copied.
            _writer.WriteNode(xml.CreateReader(), false);
        }

        protected void Close()
        {
            _writer.WriteEndElement();
            _writer.Flush();
            _writer.Close();
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposing)
                return;
            if (_disposed)
                return;
            if (_writer != null)
                Close();
            _disposed = true;
        }

        private readonly string _name;
        private readonly string _fileName;
        private XmlTextWriter _writer;
        private bool _disposed;
    }
}
