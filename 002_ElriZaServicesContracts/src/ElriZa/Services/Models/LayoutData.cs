/*
 * One layout: its id, titles, owning matter type and state, applicable card types, whether it
 * shows on a matter, and its description field id.
 */
namespace ElriZa.Services.Models
{
    public class LayoutData
    {
        public string LayoutId { get; set; }

        public string Title { get; set; }

        public string DisplayName { get; set; }

        public bool IsShownOnMatter { get; set; }

        public string MatterTypeId { get; set; }

        public string[] CardTypes { get; set; }

        public string State { get; set; }

        public string DescriptionFieldId { get; set; }
    }
}
