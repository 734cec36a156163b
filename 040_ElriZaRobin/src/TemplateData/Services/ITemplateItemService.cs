/*
 * Converts a LeapTemplate's fields, or separately its eNotes, into lists of TemplateItem for the
 * template data services.
 */
namespace ElriZa.Robin.TemplateData.Services
{
    using System.Collections.Generic;
    using ElriZa.Robin.TemplateData.Models;
    using ElriZa.Templates.AppData;

    public interface ITemplateItemService
    {
        List<TemplateItem> ConvertTemplateFieldsToTemplateItems(LeapTemplate templateData);
        List<TemplateItem> ConvertEnotesToTemplateItems(LeapTemplate templateData);
    }
}
