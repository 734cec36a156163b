// Stand-in for Word (Microsoft.Office.Interop.Word), the members the automation core (007) calls beyond the others
// here: the mail-merge fields of a document as MailMergeField items (its MERGEFIELD fields), and the window-state
// and built-in-property names.
using System.Collections;
using System.Linq;

namespace Microsoft.Office.Interop.Word
{
    public enum WdWindowState { wdWindowStateNormal = 0, wdWindowStateMaximize = 1, wdWindowStateMinimize = 2 }

    public enum WdBuiltInProperty { wdPropertyTitle = 1, wdPropertySubject = 2, wdPropertyAuthor = 3, wdPropertyKeywords = 4, wdPropertyComments = 5 }

    /// <summary>One MERGEFIELD field of a document, seen through its mail merge.</summary>
    public class MailMergeField
    {
        private readonly Field _field;
        internal MailMergeField(Field field) { _field = field; }
        public Range Code => _field.Code;
        public WdFieldType Type => _field.Type;
    }

    public partial class MailMergeFields : IEnumerable
    {
        public IEnumerator GetEnumerator() => _doc.FieldList.Where(f => f.Type == WdFieldType.wdFieldMergeField).Select(f => new MailMergeField(f)).ToList().GetEnumerator();
    }
}
