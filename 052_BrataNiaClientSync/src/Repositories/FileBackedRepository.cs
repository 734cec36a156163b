/*
 * Abstract base for repositories of T backed by XML files; each subclass supplies a fresh
 * instance, its send folder and the conversion from an XML element to T.
 */
using System.Xml.Linq;
using BrataNia.Common.Xml;

namespace BrataNia.Client.Sync.Repositories
{
    abstract class FileBackedRepository<T> : IRepository
    {
        public abstract IRepository New();
        protected abstract string SendFolder();
        protected abstract T CreateItemFromXml(XElement itemXml);

        public T GetFirstFromSyncQueue()
        {
            throw new System.NotImplementedException();
        }

        public void RemoveFromSyncQueue()
        {
        }
    }
}
