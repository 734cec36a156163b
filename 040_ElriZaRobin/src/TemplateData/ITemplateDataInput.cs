namespace ElriZa.Robin.TemplateData
{
    using ElriZa.Templates.AppData;

    public interface ITemplateDataInput
    {
        /// <summary>
        /// The template whose data is inserted.
        /// </summary>
        LeapTemplate CurrentTemplateData { get; set; }

        bool ContentDevelopmentEnabled { get; set; }
    }
}
