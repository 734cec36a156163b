/*
 * Defines equality for LeapContact. Two contacts match when their trimmed descriptions are equal
 * ignoring case and their addresses match pairwise, in order, ignoring case. When the descriptions
 * differ, they still match if both have the same non-empty RecordId ignoring case. Any exception,
 * such as from a null Description or Addresses, is logged and the pair is treated as unequal.
 */
using ElriZa.Services.Contracts.Models;
using ElriZa.Services.Logging;
using System;
using System.Collections.Generic;

namespace ElriZa.Services.Leap
{
    /// <summary>
    /// Custom comparer for the LeapContact model
    /// </summary>
    internal class LeapContactComparer : IEqualityComparer<LeapContact>
    {
        private readonly ILogger _logger;

        internal LeapContactComparer()
        {
            _logger = LoggerFactory.Create<LeapContactComparer>();
        }

        public bool Equals(LeapContact x, LeapContact y)
        {
            var areEqual = false;
            try
            {
                // first compare the description
                var result = string.Compare(x.Description.Trim(), y.Description.Trim(), true);
                if (result != 0)
                    return string.IsNullOrEmpty(x.RecordId) is false && string.IsNullOrEmpty(y.RecordId) is false
                        && string.Compare(x.RecordId, y.RecordId, true) == 0;

                // then compare the addresses
                if (x.Addresses.Count != y.Addresses.Count)
                    return false;

                for (var i = 0; i <= x.Addresses.Count - 1; i++)
                {
                    result = string.Compare(x.Addresses[i].Trim(), y.Addresses[i].Trim(), true);
                    if (result != 0)
                        return false;
                }

                areEqual = true;
            }
            catch (Exception ex)
            {
                _logger.Error(ex);
            }

            return areEqual;
        }

        public int GetHashCode(LeapContact obj)
        {
            // The same hash for every contact makes hashed collections call Equals for each pair.
            // This is needed because contacts equal by RecordId can differ in description.
            return 0; // Its important to always return 0, since we have our own equality logic
        }
    }
}
