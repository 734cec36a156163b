using System.Linq;
using Leap.Common.Dashboard.Models;
using Newtonsoft.Json;
using Xunit;

namespace Leap.Common.Dashboard.Models.Tests
{
    public class DashboardModelTests
    {
        private const string Reply = @"{
  ""monthlySummaries"": [
    { ""year"": 2024, ""month"": 5, ""totalSize"": 0.5, ""totalNumber"": 3, ""sizeUnit"": -1,
      ""records"": [ { ""documentType"": 2, ""size"": 0.25, ""number"": 1 }, { ""documentType"": 1, ""size"": 0.25, ""number"": 2 } ] }
  ],
  ""totalSummary"": { ""totalSize"": 10240, ""totalNumber"": 40, ""sizeUnit"": 0, ""records"": [ { ""documentType"": 3, ""size"": 10240, ""number"": 40 } ] }
}";

        [Fact]
        public void StatisticsReply_DeserializesAndRescalesAsTheDashboardDoes()
        {
            // 043 reads the Docs API reply, then switches sub-kilobyte months to bytes.
            var stats = JsonConvert.DeserializeObject<DashboardDocumentStatistics>(Reply);
            var month = stats.MonthlySummaries.Single();

            Assert.Equal(DashboardDocumentSizeUnit.Kilobyte, month.SizeUnit);
            Assert.Equal(DashboardDocumentType.PDF, month.Records[0].DocumentType);
            Assert.Equal(5, month.Month);

            month.ConvertToSizeUnit(DashboardDocumentSizeUnit.Byte);
            stats.TotalSummary.ConvertToSizeUnit(DashboardDocumentSizeUnit.GB);
            stats.TotalSummary.ConvertToSizeUnit(DashboardDocumentSizeUnit.GB);

            Assert.Equal(512, month.TotalSize);
            Assert.Equal(256, month.Records[1].Size);
            Assert.Equal(DashboardDocumentSizeUnit.Byte, month.SizeUnit);
            Assert.Equal(10, stats.TotalSummary.TotalSize);
            Assert.Equal(10, stats.TotalSummary.Records[0].Size);
            Assert.Contains("\"sizeUnit\":1", JsonConvert.SerializeObject(stats.TotalSummary));
        }

        [Theory]
        [InlineData("DOCX", DashboardDocumentType.Documents)]
        [InlineData("pdf", DashboardDocumentType.PDF)]
        [InlineData("Jpeg", DashboardDocumentType.Images)]
        [InlineData("msg", DashboardDocumentType.Emails)]
        [InlineData("wav", DashboardDocumentType.Media)]
        [InlineData("zip", DashboardDocumentType.Other)]
        [InlineData("", DashboardDocumentType.Other)]
        public void Extension_MapsToCategory(string extension, DashboardDocumentType expected)
        {
            Assert.Equal(expected, DashboardDocumentRecord.GetDocumentTypeFromExtension(extension));
        }
    }
}
