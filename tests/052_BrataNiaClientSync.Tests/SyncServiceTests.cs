using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

namespace BrataNia.Client.Sync.Tests
{
    /// <summary>
    /// The sync service's jobs, run under mono-service against the sync server stand-in.
    /// </summary>
    [Collection("sync service")]
    public class SyncServiceTests : IClassFixture<SyncServiceRun>
    {
        private readonly SyncServiceRun _run;

        public SyncServiceTests(SyncServiceRun run)
        {
            _run = run;
        }

        [Fact]
        public void LogOnAnswersWithTheUsersMetaData()
        {
            var response = _run.LogOnResponse;
            Assert.NotNull(response);
            Assert.Equal("Success", (string)response.Attribute("ActionResult"));
            Assert.Equal(SyncServiceRun.StaffId.ToString(), (string)response.Element("StaffId"));
            Assert.Equal("AU", (string)response.Element("CountryCode"));
        }

        [Fact]
        public void ServerMessagesUpdateTheMatterAndTheCard()
        {
            var matter = _run.WaitForFile(_run.UserData(Path.Combine("Matters", SyncServiceRun.MatterId + ".xml")));
            var card = _run.WaitForFile(_run.UserData(Path.Combine("Cards", SyncServiceRun.CardId + ".xml")));
            Assert.Contains("<FileNumber>2026/001</FileNumber>", matter);
            Assert.Contains("<CardName>Smith, John</CardName>", card);
        }

        [Fact]
        public void MatterListAndDocumentRequestsFillTheRepositories()
        {
            var documentId = Guid.NewGuid();
            _run.Put("admin/records/MatterListEntry/" + SyncServiceRun.MatterId,
                $"<Matter guid=\"{SyncServiceRun.MatterId}\" ver=\"1\"><MatterType>Conveyancing</MatterType><DeleteCode>0</DeleteCode><FileNumber>2026/001</FileNumber></Matter>");
            _run.Put("admin/records/Document/" + documentId,
                $"<Document><Version><RecordId>{documentId}</RecordId></Version><MatterId>{SyncServiceRun.MatterId}</MatterId><Name>Contract</Name></Document>");

            var document = _run.Request("DownloadRecord", new XElement("RequestItems", new XAttribute("Type", "Document"),
                new XElement("RequestItem", new XAttribute("Id", documentId))));
            var matterList = _run.Request("GetMatterList");

            Assert.Equal("Success", (string)document.Attribute("ActionResult"));
            Assert.Contains("<Name>Contract</Name>", File.ReadAllText(_run.UserData(Path.Combine("Documents", documentId + ".xml"))));
            Assert.Equal("Success", (string)matterList.Attribute("ActionResult"));
            var list = XElement.Load(_run.UserData(Path.Combine("Matters", "MatterList.xml")));
            Assert.Equal(SyncServiceRun.MatterId.ToString(), (string)list.Elements("Matter").Single().Attribute("guid"));
        }

        [Fact]
        public void ALocalMatterChangeReachesTheServer()
        {
            var matterId = Guid.NewGuid();
            var send = _run.UserData(Path.Combine("Matters", "Send", matterId + ".xml"));
            File.WriteAllText(send + ".part", $"<Matter><Version><RecordId>{matterId}</RecordId><BaseVersion>2</BaseVersion></Version><FileNumber>2026/077</FileNumber></Matter>");
            File.Move(send + ".part", send);

            string onServer = null;
            for (var i = 0; i < 80 && onServer == null; i++)
            {
                System.Threading.Thread.Sleep(250);
                onServer = _run.Get("admin/records/Matter/" + matterId);
            }
            Assert.NotNull(onServer);
            Assert.Contains("<FileNumber>2026/077</FileNumber>", onServer);
            Assert.False(File.Exists(send));
        }

        [Fact]
        public void ASubscribedCardIsDownloadedAsItsPackage()
        {
            var cardId = Guid.NewGuid();
            _run.Put("admin/records/Card/" + cardId, $"<Card><Version><RecordId>{cardId}</RecordId><BaseVersion>1</BaseVersion></Version><CardName>Jones, Mary</CardName></Card>");

            var response = _run.Request("SubscribeCard", new XElement("CardId", cardId));

            Assert.Equal("Success", (string)response.Attribute("ActionResult"));
            Assert.Contains("<CardName>Jones, Mary</CardName>", File.ReadAllText(_run.UserData(Path.Combine("Cards", cardId + ".xml"))));
        }

        [Fact]
        public void ARecordTypeTheClientDoesNotDownloadIsABadRequest()
        {
            var response = _run.Request("DownloadRecord", new XElement("RequestItems", new XAttribute("Type", "TimesheetData"),
                new XElement("RequestItem", new XAttribute("Id", "1"))));

            Assert.Equal("BadRequest", (string)response.Attribute("ActionResult"));
        }

        // The desktop program's add-to-list request for a matter that the server sent without cards.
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
