/*
 * Display text and icon for a link access option; the access type defaults to view-only.
 */
using ElriZa.Services.Contracts.Models;

namespace ElriZa.Robin.OutlookShare.Models
{
    public class ObvoLioDocumentViewType
    {
        public string Display { get; set; }

        public string Icon { get; set; }

        public ObvoLioDocumentAccessType ObvolioLinkViewType { get; set; } = ObvoLioDocumentAccessType.ViewOnly;
    }

    
}
