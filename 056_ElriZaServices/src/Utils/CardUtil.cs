using System.Collections.Generic;
using System.Xml.Linq;

namespace ElriZa.Services.Utils
{
    public static class CardUtil
    {
        /// <summary>
        /// Keeps the Value of every WebAddress whose Type contains EMAIL (any case); empty values
        /// are skipped and duplicates kept.
        /// </summary>
        public static List<string> ExtractEmailAddressFromCardsPersons(IEnumerable<XElement> webAddresses)
        {
            var emailAddresses = new List<string>();
            if (webAddresses == null)
            {
                return emailAddresses;
            }
            foreach (var webAddress in webAddresses)
            {
                var type = webAddress.Element("Type")?.Value;
                var value = webAddress.Element("Value")?.Value;
                if (!string.IsNullOrEmpty(type) && type.ToUpperInvariant().Contains("EMAIL") && !string.IsNullOrEmpty(value))
                {
                    emailAddresses.Add(value);
                }
            }
            return emailAddresses;
        }
    }
}
