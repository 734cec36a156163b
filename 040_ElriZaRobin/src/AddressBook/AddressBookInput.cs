using ElriZa.Robin.PrismCommon;

namespace ElriZa.Robin.AddressBook
{
    /// <summary>
    /// What the add-ins hand to the address book: the matter whose contacts are listed and the
    /// recipients already on the item (mapped onto Context by property name).
    /// </summary>
    public class AddressBookInput : WindowInputBase
    {
        public string MatterId { get; set; }
        public string To { get; set; }
        public string CC { get; set; }
        public string BCC { get; set; }
    }
}
