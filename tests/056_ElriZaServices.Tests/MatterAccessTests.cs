using System.Data.SQLite;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Dapper;
using ElriZa.Services.DI;
using ElriZa.Services.Contracts;
using Xunit;

namespace ElriZa.Services.Tests
{
    [Collection("host")]
    public class MatterAccessTests
    {
        private readonly LeapHost _host;

        public MatterAccessTests(LeapHost host)
        {
            _host = host;
        }

        [Fact]
        public async Task An_access_controlled_matter_is_listed_only_for_a_role_whose_own_access_flag_is_on()
        {
            using (var leap = new SQLiteConnection("Data Source=" + Path.Combine(_host.InstanceFolder, "Data", "Database", "LEAP.db")))
            {
                leap.Open();
                // M4: S1 acts without access, S2 is responsible with access. M5: S1 acts with access.
                leap.Execute(@"INSERT INTO MatterList (MatterId, Type, State, DeleteCode, LastUpdate, FileNumber, Status, Staff, Responsible, ResponsibleAccess,
                    Acting, ActingAccess, AssistingAccess, CreditAccess, DescriptionFirst, ACLEnabled, IsCurrent, TaxFree, LABillingMode, LABillingStage,
                    LAIsLegalAidMatter, Version) VALUES (@id, 'Conveyancing', 'NSW', 0, '2024-05-01 10:00:00', @id, 'Open', 'XX',
                    'S2', @responsibleAccess, 'S1', @actingAccess, 0, 0, 'Sale of ' || @id, 1, 1, 0, 0, 0, 0, 1)",
                    new[] { new { id = "M4", responsibleAccess = 1, actingAccess = 0 }, new { id = "M5", responsibleAccess = 0, actingAccess = 1 } });
                try
                {
                    var matters = await ServiceLocator.Resolve<IMatterListService>().GetMatterList("S1");

                    Assert.Equal(new[] { "M1", "M5" }, matters.Select(m => m.MatterId).ToArray());
                }
                finally
                {
                    leap.Execute("DELETE FROM MatterList WHERE MatterId IN ('M4', 'M5')");
                }
            }
        }
    }
}
