/*
 * Word templates: a version list saved from XML, which returns a bool, and single templates; this
 * is not an IRepository.
 */
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Repositories
{
    public interface IWordTemplateRepository
    {
        bool SaveVersionListXml(XElement versionListXml, bool notifyNordeDor = true);
        void SaveWordTemplate(Model.WordTemplate wordTemplateXml);
    }
}
