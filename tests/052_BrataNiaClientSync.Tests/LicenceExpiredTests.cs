using System;
using System.Xml.Linq;
using Xunit;

namespace BrataNia.Client.Sync.Tests
{
    public sealed class AccountDisabledRun : SyncServiceRun
    {
        public AccountDisabledRun() : base(true)
        {
        }
    }

    /// <summary>
    /// The sync state machine: an AccountDisabled server message puts the service into the licence
    /// expired state, which answers the desktop program's requests with LicenseExpired.
    /// </summary>
    [Collection("sync service")]
    public class LicenceExpiredTests : IClassFixture<AccountDisabledRun>
    {
        private readonly AccountDisabledRun _run;

        public LicenceExpiredTests(AccountDisabledRun run)
        {
            _run = run;
        }

        [Fact]
        public void AfterAccountDisabledRequestsAreAnsweredLicenseExpired()
        {
            XElement response = null;
            // The message is handled shortly after the service starts; until then requests still succeed.
            for (var i = 0; i < 10; i++)
            {
                response = _run.Request("DownloadRecord", new XElement("RequestItems", new XAttribute("Type", "Document"),
                    new XElement("RequestItem", new XAttribute("Id", Guid.NewGuid()))));
                if ((string)response?.Attribute("ActionResult") == "LicenseExpired") break;
                System.Threading.Thread.Sleep(500);
            }

            Assert.Equal("LicenseExpired", (string)response.Attribute("ActionResult"));
        }
    }
}
