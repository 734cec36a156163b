/*
 * Holds one DateTime, Timestamp, with no behaviour of its own.
 */
#region

using System;

#endregion

namespace ElriZa.Content.Models
{
    public class RenmeNiaAddinStatus
    {
        public DateTime Timestamp { get; set; }
    }
}
