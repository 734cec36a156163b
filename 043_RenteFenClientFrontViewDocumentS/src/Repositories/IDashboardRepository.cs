/*
 * Loads the dashboard's document statistics asynchronously, using the given configuration and a
 * cancellation token.
 */
using Leap.Common.Dashboard.Models;
using RenteFen.Client.FrontView.DocumentStatistics.Configuration;
using System.Threading;
using System.Threading.Tasks;

namespace RenteFen.Client.FrontView.DocumentStatistics.Repositories
{
    public interface IDashboardRepository
    {
        Task<DashboardDocumentStatistics> GetDocumentStatisticsAsync(Config config, CancellationToken cancellationToken);
    }
}
