// Stand-in for Outlook's contact item (Microsoft.Office.Interop.Outlook): a contact held in memory with the fields the
// parts set; saving files it in its folder (a contacts folder's Items.Add makes one).
using System.Collections.Generic;
using System.Xml.Linq;

namespace Microsoft.Office.Interop.Outlook
{
    public partial class ContactItem : OutlookItem
    {
        private string _email1DisplayName;

        internal ContactItem(ApplicationClass app) : base(app) { }

        internal override OlDefaultFolders DefaultFolder => OlDefaultFolders.olFolderContacts;
        public override OlObjectClass Class => OlObjectClass.olContact;
        public string FirstName { get; set; }
        public string JobTitle { get; set; }
        public string Nickname { get; set; }
        public string Email1Address { get; set; }
        /// <summary>As in Outlook, the name and address unless the code set one.</summary>
        public string Email1DisplayName { get => _email1DisplayName ?? $"{FirstName} ({Email1Address})"; set => _email1DisplayName = value; }

        internal override IEnumerable<XElement> Fields() => new[] { new XElement("firstName", FirstName), new XElement("jobTitle", JobTitle),
            new XElement("nickname", Nickname), new XElement("email1Address", Email1Address), new XElement("email1DisplayName", Email1DisplayName) };
    }
}
