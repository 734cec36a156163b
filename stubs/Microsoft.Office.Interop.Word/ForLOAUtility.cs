// Stand-in for Word (Microsoft.Office.Interop.Word), what the automation core calls for the LOA utility (028) beyond
// the others here: Word's AttachedTemplate is a Variant that takes a template's path (String.Empty detaches it).
namespace Microsoft.Office.Interop.Word
{
    public partial class Template
    {
        public static implicit operator Template(string fullName) => new Template(string.IsNullOrEmpty(fullName) ? "Normal.dotm" : fullName);
    }
}
