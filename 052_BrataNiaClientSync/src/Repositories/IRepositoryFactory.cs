/*
 * Creates a repository of the requested interface type; the constraint limits T to IRepository
 * types.
 */
namespace BrataNia.Client.Sync.Repositories
{
    public interface IRepositoryFactory
    {
        T Create<T>() where T : IRepository;
    }
}
