using ElriZa.Robin.Common.Models.ObvoLio;
using ElriZa.Templates.AppData;

namespace ElriZa.Robin.TemplateData
{
    /// <summary>
    /// Current template and content-development flag passed between windows.
    /// </summary>
    public class TemplateDataInput : ITemplateDataInput
    {
        public LeapTemplate CurrentTemplateData { get; set; }
        public bool ContentDevelopmentEnabled { get; set; }
    }
}
