/*
 * Input for ICalculationService.CreateSession. Data-annotation validation requires only the matter
 * identifier. The document, default table and person values are optional, and Trace defaults to
 * false.
 */
using System.ComponentModel.DataAnnotations;

namespace ElriZa.Core.DTOs
{
    public class CreateSessionRequest
    {
        [Required]
        public string MatterId { get; set; }
        public string DocumentId { get; set; }
        public string DefaultTableId { get; set; }
        public string DefaultTableOrder { get; set; }
        public string DefaultPersonInstance { get; set; }
        public bool Trace { get; set; }
    }
}
