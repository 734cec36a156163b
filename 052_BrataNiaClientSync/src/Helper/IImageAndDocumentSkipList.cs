/*
 * Set-like contract for document names: put, remove and membership test.
 */
namespace BrataNia.Client.Sync.Helper
{
    public interface IImageAndDocumentSkipList
    {
        void Put(string documentName);
        void Remove(string documentName);
        bool Contains(string documentName);
    }
}
