/*
 * Tracks a file that was not uploaded, with its resend count and creation time, and converts it to
 * and from a File element with attributes.
 */
using System;
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Model
{
    
    class FileNotUploaded
    {
        public string FileName { get; set; }
        public DateTime Created { get; set; }
        public int ResendCount { get; set; }

        public XElement ToXml()
        {
            // Created is written with DateTime.ToString(), the current culture's general format.
            return new XElement("File", new XAttribute("name", FileName),
                                        new XAttribute("resendCount", ResendCount),
                                        new XAttribute("Created", Created.ToString()));
        }

        public FileNotUploaded FromXml(XElement xml)
        {
            // Fills this instance and returns it, so new FileNotUploaded().FromXml(xml) works in
            // one expression.
            FileName = xml.GetAttr<string>("name");
            ResendCount = xml.GetAttr<int>("resendCount");
            Created = xml.GetAttr<DateTime>("Created");
            return this;
        }
    }
}
