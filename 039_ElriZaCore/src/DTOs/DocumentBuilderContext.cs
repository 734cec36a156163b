/*
 * Carries per-build state: the document's creation date and number, identifiers each paired with
 * their raw JSON, default table and person choices, free-form JObject parameters, and session
 * flags. The identifier and JSON strings default to empty strings rather than null. The default
 * table, person, session and parameters values stay null until set.
 */
using System;
using Newtonsoft.Json.Linq;

namespace ElriZa.Core.DTOs
{
    public class DocumentBuilderContext
    {
        public DateTime DocumentCreationDate { get; set; }
        public string DocumentNumber { get; set; }
        public string MatterId { get; set; } = "";
        public string MatterJson { get; set; } = "";
        public string DocumentId { get; set; } = "";
        public string DocumentJson { get; set; } = "";
        public string FirmId { get; set; } = "";
        public string FirmJson { get; set; } = "";
        public string CardId { get; set; } = "";
        public string CardJson { get; set; } = "";
        public string DefaultTableId { get; set; }
        public string DefaultTableOrder { get; set; }
        public string DefaultPersonInstance { get; set; }
        public JObject Parameters { get; set; }
        public bool Trace { get; set; }
        public string SessionId { get; set; }
        public bool IsNew { get; set; }
    }
}
