using ElriZa.Robin.PrismCommon;

namespace ElriZa.Robin.ImportTemplate
{
    /// <summary>
    /// Window input that also serves as the context source for mapping.
    /// </summary>
    public class ImportTemplateInput : WindowInputBase, IContext
    {
        public string CurrentTemplate { get; set; }
    }
}
