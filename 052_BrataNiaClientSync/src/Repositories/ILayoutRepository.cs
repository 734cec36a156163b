/*
 * Stores layouts: a Layout object, a responsive layout passed as a string, and a zipped super
 * layout file.
 */
using BrataNia.Client.Sync.Model;

namespace BrataNia.Client.Sync.Repositories
{
    public interface ILayoutRepository : IRepository
    {
        void Save(Layout layout);
        void SaveResponsiveLayout(string responsiveLayoutFile);

        void SaveSuperLayout(string zippedSuperLayoutFile);
    }
}
