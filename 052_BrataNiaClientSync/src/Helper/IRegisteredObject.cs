/*
 * Lifecycle contract with one Start and one Stop operation.
 */
namespace BrataNia.Client.Sync.Helper
{
    public interface IRegisteredObject
    {
        void Stop();
        void Start();
    }
}
