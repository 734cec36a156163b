// Stand-in for Redemption's RDOSession.CurrentUser (LEAPRedemption): the signed-in user of the Outlook session the RDO
// session shares, as the Outlook add-in (031) reads it at start-up; only the members it calls.
namespace LEAPRedemption
{
    public partial class LEAPRDOSession
    {
        public RDOAddressEntry CurrentUser => new RDOAddressEntry(Session.CurrentUser.Name, Session.CurrentUser.Address);
    }

    public partial class RDOAddressEntry
    {
        internal RDOAddressEntry(string name, string address) { Name = name; SMTPAddress = address; }

        public string Name { get; }
        public string SMTPAddress { get; }
    }
}
