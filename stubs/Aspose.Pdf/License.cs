// Stand-in for Aspose.Pdf.License, with only the members the parts call. A licence check: no file is a key,
// so SetLicense always throws as the toolkit does for a missing licence, and nothing passes it.
using System.IO;

namespace Aspose.Pdf
{
    public partial class License
    {
        public bool Embedded { get; set; }

        public void SetLicense(string licenseName)
        {
            throw new FileNotFoundException("Cannot find license '" + licenseName + "'.", licenseName);
        }
    }
}
