/*
 * Returns an instance of T; the polling managers resolve their dependencies through it.
 */
namespace BrataNia.Client.Sync.Helper
{
    public interface IObjectBuilder
    {
        T Get<T>();
    }
}
