using System.IO;
using System.Xml.Linq;
using Xunit;

namespace BrataNia.Client.Sync.Tests
{
    /// <summary>
    /// The desktop program's add-to-list request for a matter that the server sent without cards.
    /// </summary>
    [Collection("sync service")]
    public class MatterListTests : IClassFixture<SyncServiceRun>
    {
        private readonly SyncServiceRun _run;

        public MatterListTests(SyncServiceRun run)
        {
            _run = run;
        }

        [Fact]
        public void AMatterWithoutCardsIsAddedToTheMatterList()
        {
            Assert.NotNull(_run.WaitForFile(_run.UserData(Path.Combine("Matters", SyncServiceRun.MatterId + ".xml"))));

            var response = _run.Request("AddToList", new XElement("RequestItems", new XAttribute("Type", "Matter"),
                new XElement("RequestItem", new XAttribute("Id", SyncServiceRun.MatterId))));

            Assert.Equal("Success", (string)response.Attribute("ActionResult"));
            Assert.Contains(SyncServiceRun.MatterId.ToString(), File.ReadAllText(_run.UserData(Path.Combine("Matters", "MatterList.xml"))));
        }
    }
}
