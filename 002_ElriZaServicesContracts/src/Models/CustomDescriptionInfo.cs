/*
 * Points to one field in one table by FieldId and TableId.
 */
namespace ElriZa.Services.Contracts.Models
{
    public class CustomDescriptionInfo
    {
        public string FieldId { get; set; }
        public string TableId { get; set; }
    }
}
