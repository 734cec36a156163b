using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;
using ElriZa.Services.Contracts;
using ElriZa.Services.DI;
using ElriZa.Services.Interfaces;
using ValbeLio.Api.Model;
using Xunit;

namespace ElriZa.Services.Tests
{
    [Collection("host")]
    public class LocalFilesTests
    {
        private readonly LeapHost _host;

        public LocalFilesTests(LeapHost host)
        {
            _host = host;
        }

        [Fact]
        public void Paths_come_from_the_user_list_and_the_instance_named_in_Last_dat()
        {
            var paths = ServiceLocator.Resolve<ILeapPathService>();

            Assert.Equal("AWS Test", paths.LeapServer);
            Assert.Equal("test", paths.Environment);
            Assert.Equal(Path.Combine(_host.InstanceFolder, "Data", "Admin", "Firm.xml"), paths.FirmXMLPath);
            Assert.Equal(Path.Combine(_host.InstanceFolder, "Data", "Database", "LEAP.db"), paths.LeapDatabasePath);
        }

        [Fact]
        public void Api_addresses_come_from_the_DNS_config_entry_of_the_users_server()
        {
            var dns = ServiceLocator.Resolve<IDnsConfigService>();
            var options = ServiceLocator.Resolve<IServiceOptions>();

            Assert.Equal(_host.Apis.BaseUrl + "docs/", dns.DocsApi);
            Assert.Equal(_host.Apis.BaseUrl + "docs/", options.ApiSettings.DocsApi);
            Assert.Equal(Region.AU, options.Region);
            Assert.Equal(Environment.TEST, options.Environment);
            Assert.Null(dns.ContentGatewayApi);
        }

        [Fact]
        public void Settings_and_firm_flags_are_read_from_their_files()
        {
            Assert.True(ServiceLocator.Resolve<IAutomationSettingsService>().GetWordSettings().ShowPrintDialog);
            Assert.True(ServiceLocator.Resolve<IFirmService>().IsByLawyersFirm);
            Assert.True(ServiceLocator.Resolve<IFirmService>().IsEnterpriseFirm);
        }

        [Fact]
        public void Containers_leave_out_hidden_deleted_and_spreadsheet_entries_and_custom_ones_go_by_their_guid()
        {
            var containers = ServiceLocator.Resolve<IContainerService>().GetContainerList(false, false);
            var all = ServiceLocator.Resolve<IContainerService>().GetContainerList(true, true);

            Assert.Equal(new[] { "17", "c0ffee00-0000-4000-8000-000000000001" }, containers.Select(c => c.ContainerId).ToArray());
            Assert.Equal(4, all.Count);
        }

        [Fact]
        public void A_sign_in_code_from_the_desktop_is_exchanged_for_a_token_and_a_wrong_one_is_refused()
        {
            _host.SignInUser();
            var token = ServiceLocator.Resolve<ITokenService>().CurrentToken;

            Assert.True(token.Expiry > System.DateTime.UtcNow.AddMinutes(30));
            Assert.False(string.IsNullOrEmpty(TokenUtils.GetTokenFirmId(token.AuthToken)));
            var refused = Assert.Throws<System.Exception>(() => ServiceLocator.Resolve<ITokenService>().UpdateCurrentToken("not-issued", System.Guid.NewGuid().ToString()));
            Assert.Equal("Unable to acquire a valid token.", refused.Message);
        }

        [Fact]
        public async Task Matters_come_from_the_local_database_filtered_by_access_and_deletion()
        {
            var matters = await ServiceLocator.Resolve<IMatterListService>().GetMatterList("S1");

            // M2 is access-controlled for S2 only, M3 is deleted.
            Assert.Equal(new[] { "M1" }, matters.Select(m => m.MatterId).ToArray());
            Assert.Equal("JS", matters[0].StaffInitials);
        }

        [Fact]
        public async Task A_precedent_version_is_asked_of_the_content_gateway_which_without_an_address_gives_none()
        {
            var version = await ServiceLocator.Resolve<IPrecedentInfoService>().GetPrecedentVersionInfo("token", "P1", "V1");

            Assert.Null(version);
        }

        [Fact]
        public async Task A_card_with_people_is_listed_by_its_people()
        {
            _host.SignInUser();
            var paths = ServiceLocator.Resolve<ILeapPathService>();
            LeapHost.Write(paths.CardRecordXMLPath("C1"), new XElement("Card", new XElement("Description", "Tom and Ann Ng")));
            LeapHost.Write(paths.PersonRecordXMLPath("P1"), new XElement("Person", new XElement("Salutation", "Mr"), new XElement("FirstName", "Tom"), new XElement("LastName", "Ng")));
            LeapHost.Write(paths.PersonRecordXMLPath("P2"), new XElement("Person", new XElement("Salutation", "Ms"), new XElement("FirstName", "Ann"), new XElement("LastName", "Ng")));
            var cards = ServiceLocator.Resolve<ICardService>();

            var client = (await cards.GetPersonCardList("M1")).Single();

            Assert.Equal("Client", client.Name);
            Assert.Equal(new[] { "P1 Mr Tom Ng", "P2 Ms Ann Ng" }, client.CardInfoList.Select(c => c.CardId + " " + c.Name?.Trim()).OrderBy(n => n).ToArray());
        }
    }
}
