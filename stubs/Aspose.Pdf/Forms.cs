// Stand-in for Aspose.Pdf.Forms (Form, XFA), with only the members the parts call. No served package reads or
// writes XFA forms: XFA is a plain stand-in that lists no field names, so callers take the AcroForm path.
using System.Collections.Generic;
using PdfSharp.Pdf;

namespace Aspose.Pdf.Forms
{
    public partial class Form
    {
        internal Form(PdfDocument pdf)
        {
            XFA = new XFA();
        }

        public XFA XFA { get; }
    }

    public partial class XFA
    {
        private readonly Dictionary<string, string> values = new Dictionary<string, string>();

        public string[] FieldNames => new string[0];

        public string this[string fieldName]
        {
            get { return values.TryGetValue(fieldName, out var v) ? v : null; }
            set { values[fieldName] = value; }
        }
    }
}
