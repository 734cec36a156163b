using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Requests
{
    /// <summary>
    /// A request to get a WordTemplateVersion list
    /// </summary>
    class GetWordTemplateVersionListRequest : Request
    {
        //Intentionally not overriding the parent implementation of AttachOtherInfoXml and ReadOtherInfo
    }
}
