/*
 * Holds one named date with its status, confirmation flags and sort order; it has only settable
 * properties and no behaviour.
 */
using System;

namespace ElriZa.Services.Models
{
    public class CriticalDate
    {
        public string Id { get; set; }
        public string Name { get; set; }
        public string Status { get; set; }
        public bool Confirmed { get; set; }

        public string ConfirmedStatus { get; set; }

        public DateTime DateValue { get; set; }
        public int Order { get; set; }
        
        public bool IsConfirmable { get;set;}
    }
}
