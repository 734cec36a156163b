/*
 * Holds the current document, its template data and the content-development flag together as one
 * ITemplateDataInput.
 */
using ElriZa.Templates.AppData;
using ElriZa.Services;

namespace ElriZa.Robin.TemplateData
{
    public class TemplateDataInput : ITemplateDataInput
    {
        public TalveRexumentInfo CurrentDocument { get; set; }
        public LeapTemplate CurrentTemplateData { get; set; }
        public bool ContentDevelopmentEnabled { get; set; }
    }
}
