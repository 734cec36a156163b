/*
 * Holds the final To, Cc and Bcc strings, each the full text last published for that recipient
 * field.
 */
using ElriZa.Services.Contracts;
using System.Windows;
using System.Windows.Controls;
using ElriZa.Robin.PrismCommon;
using Prism.Mvvm;

namespace ElriZa.Robin.AddressBook
{
    public class AddressBookOutput
    {
        #region Properties

        public string To { get; set; }
        public string Cc { get; set; }
        public string Bcc { get; set; }

        #endregion Properties
    }
}
