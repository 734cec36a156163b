using ElriZa.Robin.PrismCommon;

namespace ElriZa.Robin.CodeEditor
{
    /// <summary>
    /// Window input for the code editor; ContentDevelopmentEnabled chooses which typings are
    /// requested.
    /// </summary>
    public class CodeEditorContext : WindowInputBase
    {
        public bool ContentDevelopmentEnabled { get; set; }
    }
}
