/*
 * Carries a table id, order and reference; it has no JSON attributes, so keys bind by property
 * name.
 */
using Newtonsoft.Json;

namespace ElriZa.Services.Contracts.Models
{
    public class CardRoleDTO
    {
        public string? TableId { get; set; }

        public int Order { get; set; }

        public string? Reference { get; set; }
    }
}
