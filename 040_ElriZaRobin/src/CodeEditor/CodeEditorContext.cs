/*
 * Carries the document being edited and a content-development flag into the code editor window.
 */
using ElriZa.Robin.PrismCommon;
using ElriZa.Services;

namespace ElriZa.Robin.CodeEditor
{
    public class CodeEditorContext : WindowInputBase
    {
        public TalveRexumentInfo CurrentDocument { get; set; }
        public bool ContentDevelopmentEnabled { get; set; }
    }
}
