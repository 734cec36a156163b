/*
 * XML-bound staff records. StaffInfoList deserializes a Staffs root with repeated Staff elements,
 * and GetStaffInitial finds one staff id, returning its stored initials or deriving them from the
 * name. StaffInfoListDTO is a separate flat shape with a user id and a bool delete code.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Serialization;

namespace ElriZa.Services.Contracts.Models
{
    // A class represent all the staff info from this firm
    [XmlRoot(ElementName = "Staffs")]
    public class StaffInfoList
    {
        [XmlElement(ElementName = "Staff")]
        public List<StaffInfo> StaffList { get; set; }

        /// <summary>
        /// Returns "" when no entry matches, and also when StaffList is null or the name is null,
        /// because the resulting exception is swallowed by the catch. Only the first match counts,
        /// so a duplicate id resolves to the earlier entry.
        /// </summary>
        public string GetStaffInitial(string staffId)
        {
            string initial = "";

            try
            {
                StaffInfo staff = StaffList.FirstOrDefault(e => e.StaffId == staffId);
                if (staff != null)
                {
                    if (string.IsNullOrWhiteSpace(staff.Initials)) // However we still return initials from staff name to the caller
                    {
                        initial = GetStaffInitials(staff.Name);
                    }
                    else
                    {
                        initial = staff.Initials;
                    }
                }
            }
            catch
            {
                // error reading staff list info
            }

            return initial;
        }

        public static string GetStaffInitials(string name)
        {
            // Each run of non-space text, with the spaces around it, shrinks to its first
            // character, and the result is then uppercased: "first middle last" becomes "FML". A
            // null name makes Replace throw.
            Regex rgx = new Regex(@"\s*([^\s])[^\s]*\s*");
            return rgx.Replace(name, "$1").ToUpper();
        }
    }

    // A class represent a staff info element
    public class StaffInfo
    {
        [XmlElement("StaffId")]
        public string StaffId { get; set; }
        [XmlElement("Initials")]
        public string Initials { get; set; }
        [XmlElement("Name")]
        public string Name { get; set; }
    }

    public class StaffInfoListDTO
    {
        public string StaffId { get; set; }
        public string UserId { get; set; }
        public string Name { get; set; }
        public string Initials { get; set; }
        public bool DeleteCode { get; set; }
    }
}
