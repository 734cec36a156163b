// Stand-in for Word (Microsoft.Office.Interop.Word), what the automation core calls for the LOA utility (028) beyond
// the others here: Word's AttachedTemplate is a Variant that takes a template's path (String.Empty detaches it); a
// document's page set-up (its margins in points, as the comments report sets them).
namespace Microsoft.Office.Interop.Word
{
    public partial class Template
    {
        public static implicit operator Template(string fullName) => new Template(string.IsNullOrEmpty(fullName) ? "Normal.dotm" : fullName);
    }

    public partial class Document
    {
        public PageSetup PageSetup { get; } = new PageSetup();
    }

    public class PageSetup
    {
        public float TopMargin { get; set; } = 72;
        public float BottomMargin { get; set; } = 72;
        public float LeftMargin { get; set; } = 72;
        public float RightMargin { get; set; } = 72;
    }
}
