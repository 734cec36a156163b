/*
 * Pairs the per-month document summaries with an overall total, serialised under the camelCase
 * names monthlySummaries and totalSummary.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Leap.Common.Dashboard.Models
{
    public class DashboardDocumentStatistics
    {
        [JsonProperty("monthlySummaries")]
        public List<DashboardDocumentSummaryMonthly> MonthlySummaries { get; set; }

        [JsonProperty("totalSummary")]
        public DashboardDocumentSummary TotalSummary { get; set; }
    }
}
