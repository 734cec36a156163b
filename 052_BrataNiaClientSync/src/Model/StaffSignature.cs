/*
 * Carries a staff member's ID and signature values, copied once from a staff list entry. The entry
 * is either passed in directly or built from a full staff record through
 * StaffListEntry.FromStaffXml. Later changes to the entry's XML do not reach these properties.
 */
using System.Xml.Linq;

namespace BrataNia.Client.Sync.Model
{
    public class StaffSignature
    {
        public StaffSignature(XElement staffXml)
        {
            // Building from raw XML runs the full entry construction, so FirstName and LastName
            // must be readable even though only the ID and signature values are kept.
            var staffListEntry = StaffListEntry.FromStaffXml(staffXml);

            this.StaffId = staffListEntry.StaffId;
            StaffIdAsString = staffListEntry.StaffIdAsString;
            Signature = staffListEntry.Signature;
            SignatureHash = staffListEntry.SignatureHash;
        }

        public StaffSignature(StaffListEntry staffListEntry)
        {
            StaffId = staffListEntry.StaffId;
            StaffIdAsString = staffListEntry.StaffIdAsString;
            Signature = staffListEntry.Signature;
            SignatureHash = staffListEntry.SignatureHash;
        }



        public static StaffSignature FromStaffXml(XElement staffXml)
        {
            return new StaffSignature(staffXml);
        }

        public static StaffSignature FromStaffListEntry(StaffListEntry staffListEntry)
        {
            return new StaffSignature(staffListEntry);
        }

        #region Properties

        public System.Guid StaffId { get; set; }

        public string StaffIdAsString { get; set; }

        public string Signature { get; set; }

        public string Base64EncodedSignature { get; set; }

        public string SignatureHash { get; set; }

        #endregion
    }
}
