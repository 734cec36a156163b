/*
 * Adds or updates an options section given as XML, with an optional NordeDor notification.
 */
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Repositories
{
    public interface IOptionRepository : IRepository
    {
        void AddOrUpdateSection(XElement xml, bool notifyNordeDor = true);
    }
}
