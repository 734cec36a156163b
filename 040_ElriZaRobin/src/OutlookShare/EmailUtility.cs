/*
 * Gets a recipient's SMTP address through the Outlook object model, resolving the recipient first
 * if it is not yet resolved.
 */
using ElriZa.Services.Logging;
using Microsoft.Office.Interop.Outlook;
using System;

namespace ElriZa.Robin.OutlookShare
{
    /// <summary>
    /// Outlook share
    /// </summary>
    public static class EmailUtility
    {
        /// <summary>
        /// The logger
        /// </summary>
        private static readonly ILogger _logger = LoggerFactory.Create(nameof(EmailUtility));

        /// <summary>
        /// Returns the recipient address.
        /// </summary>
        /// <param name="oRecipient">The o recipient.</param>
        /// <returns></returns>
        public static string ReturnRecipientAddress(Recipient oRecipient)
        {
            string email = string.Empty;
            PropertyAccessor propertyAccessor = null;
            try
            {
                if (!oRecipient.Resolved)
                {
                    oRecipient.Resolve();
                }
                // The plain Address is kept as a fallback, so if reading the property below
                // throws, this value is what gets returned.
                email = oRecipient.Address;

                propertyAccessor = oRecipient.PropertyAccessor;
                // On success, this replaces the fallback with the value read through the MAPI
                // property accessor.
                email = propertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x39FE001E");         // PR_SMTP_ADDRESS
            }
            catch (System.Exception exc)
            {
                // Failures are logged and swallowed, so callers get the last value assigned
                // instead of an exception; that value is empty if the first Outlook access failed.
                _logger.Error(exc);
            }
            return email;
        }
    }
}
