/*
 * Input for the template data view: the current document, the current LeapTemplate and the content
 * development flag.
 */
namespace ElriZa.Robin.TemplateData
{
    using ElriZa.Templates.AppData;
    using ElriZa.Services;

    public interface ITemplateDataInput
    {
        TalveRexumentInfo CurrentDocument { get; set; }
        LeapTemplate CurrentTemplateData { get; set; }

        bool ContentDevelopmentEnabled { get; set; }
    }
}
