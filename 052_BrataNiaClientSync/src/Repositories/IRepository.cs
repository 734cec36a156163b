/*
 * Base repository contract; New returns another repository, typed only as IRepository.
 */
namespace BrataNia.Client.Sync.Repositories
{
    public interface IRepository
    {
        IRepository New();
    }
}
