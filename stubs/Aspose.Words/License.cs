// Stand-in for Aspose.Words.License, with only the members the parts call. A licence check: no file is a key,
// so SetLicense always throws as the toolkit does for a missing licence, and nothing passes it.
using System.IO;

namespace Aspose.Words
{
    public partial class License
    {
        public void SetLicense(string licenseName)
        {
            throw new FileNotFoundException("Cannot find license '" + licenseName + "'.", licenseName);
        }
    }
}
