/*
 * Turns custom XML strings into a CustomXmlFieldsCollections and derives lists from it. Parse
 * reads every kind from an ICustomXmlFields, while ParsePartial reads only the asks and functions
 * XML. In both, the flag says whether the input is Base64-encoded. The remaining methods extract
 * paths, paths with default file identifiers, fields and value sources from a parsed collection.
 */
using System.Collections.Generic;
using ElriZa.Content.Models;
using ElriZa.Core.DTOs;
using ElriZa.Core.Models;

namespace ElriZa.Core.Services.Contracts
{
    public interface ICustomXmlFieldsParser
    {
        CustomXmlFieldsCollections Parse(ICustomXmlFields customXmlFieldsRequest, bool isBase64Encoded);
        CustomXmlFieldsCollections ParsePartial(string leapAskXml, string leapFunctionsXml, bool isBase64Encoded);
        List<string> GetJsPaths(CustomXmlFieldsCollections fields);
        List<PathWithDefaultFileId> GetPathsWithDefaultFileId(CustomXmlFieldsCollections fields);
        List<IField> GetFieldList(CustomXmlFieldsCollections fields);
        List<IValueSource> GetValueSources(CustomXmlFieldsCollections fields);
    }
}
