/*
 * Always supplies a new DataFileRepositoryFactory as the repository factory.
 */
namespace BrataNia.Client.Sync.Repositories
{
    public class RepositoryFactory
    {
        public static IRepositoryFactory GetFactory()
        {
            return new DataFileRepositoryFactory();
        }
    }
}
