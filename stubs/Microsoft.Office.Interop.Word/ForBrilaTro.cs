// Stand-in for Word (Microsoft.Office.Interop.Word), the members the automation core (007) calls beyond the others
// here: the mail-merge fields of a document as MailMergeField items (its MERGEFIELD fields), the window-state
// and built-in-property names, the comparison of two documents (a new document with the revised text, the
// differences marked as inserted and deleted words), the template add-ins (those of Word's Startup folder installed as
// Word starts) and the language and proofing of a range's text.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;

namespace Microsoft.Office.Interop.Word
{
    public enum WdWindowState { wdWindowStateNormal = 0, wdWindowStateMaximize = 1, wdWindowStateMinimize = 2 }

    public enum WdLanguageID { wdEnglishUS = 1033, wdEnglishAUS = 3081 }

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

    public partial class ApplicationClass
    {
        private static int _compared;

        /// <summary>Word's comparison into a new document: the revised text, word by word, with the original's words that the
        /// revised one lacks kept as deletions and its new words marked as insertions (before them).</summary>
        public Document CompareDocuments(Document OriginalDocument, Document RevisedDocument)
        {
            string[] Words(Document d) => Regex.Matches(d.Main.Text.ToString(), @"\S+\s*|\s+").Cast<Match>().Select(m => m.Value).ToArray();
            string[] a = Words(OriginalDocument), b = Words(RevisedDocument);
            var common = new int[a.Length + 1, b.Length + 1];
            for (int i = a.Length - 1; i >= 0; i--)
                for (int j = b.Length - 1; j >= 0; j--)
                    common[i, j] = a[i] == b[j] ? common[i + 1, j + 1] + 1 : Math.Max(common[i + 1, j], common[i, j + 1]);
            var text = new StringBuilder();
            var marks = new List<(int Start, int End, bool Inserted)>();
            void Put(string word, bool? inserted)
            {
                int last = marks.Count - 1;
                if (inserted is bool ins && last >= 0 && marks[last].Inserted == ins && marks[last].End == text.Length) marks[last] = (marks[last].Start, text.Length + word.Length, ins);
                else if (inserted != null) marks.Add((text.Length, text.Length + word.Length, inserted.Value));
                text.Append(word);
            }
            for (int i = 0, j = 0; i < a.Length || j < b.Length;)
                if (i < a.Length && j < b.Length && a[i] == b[j]) { Put(a[i++], null); j++; }
                else if (j == b.Length || (i < a.Length && common[i + 1, j] >= common[i, j + 1])) Put(a[i++], false);
                else Put(b[j++], true);
            var result = new Document(this, "Compare Result " + ++_compared);
            result.Main.Replace(0, 0, text.ToString());
            result.Revisions.AddRange(marks.Select(m => (new Range(result.Main, m.Start, m.End), m.Inserted)));
            Documents.Items.Add(result);
            Activate(result);
            return result;
        }
    }

    public partial class Document
    {
        /// <summary>Tracked changes: the range and whether it was inserted (else deleted).</summary>
        internal readonly List<(Range Range, bool Inserted)> Revisions = new List<(Range, bool)>();
        /// <summary>The language and proofing set on spans of the text, as the highlights are kept.</summary>
        internal readonly List<(Range Range, WdLanguageID Language)> Languages = new List<(Range, WdLanguageID)>();
        internal readonly List<(Range Range, int NoProofing)> Proofing = new List<(Range, int)>();
    }

    public partial class Range
    {
        /// <summary>The language of the range's text, kept by the document (so a field's result read again has it); text
        /// nobody set is in Word's default editing language.</summary>
        public WdLanguageID LanguageID
        {
            get => Mark(Document.Languages, WdLanguageID.wdEnglishUS);
            set => SetMark(Document.Languages, value);
        }

        /// <summary>Whether spelling and grammar checks skip the range's text (True -1, False 0), kept as LanguageID is.</summary>
        public int NoProofing
        {
            get => Mark(Document.Proofing, 0);
            set => SetMark(Document.Proofing, value);
        }
    }

    public partial class ApplicationClass
    {
        /// <summary>Word's template add-ins; as Word starts it installs those in its Startup folder (AppData\Microsoft\Word\STARTUP).</summary>
        public AddIns AddIns { get; } = new AddIns(System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Microsoft", "Word", "STARTUP"));
    }

    public class AddIns : IEnumerable
    {
        private readonly List<AddIn> _items = new List<AddIn>();

        internal AddIns(string startup)
        {
            if (System.IO.Directory.Exists(startup)) foreach (var file in System.IO.Directory.GetFiles(startup, "*.dot*").OrderBy(f => f)) Add(file);
        }

        /// <summary>Adds a template to the list of add-ins and installs it unless Install is False; the file must be there.</summary>
        public AddIn Add(string FileName, object Install = null)
        {
            var path = System.IO.Path.GetFullPath(FileName);
            if (!System.IO.File.Exists(path)) throw new System.Runtime.InteropServices.COMException("Word cannot open the add-in " + path + ".");
            var addIn = _items.FirstOrDefault(a => a.File == path);
            if (addIn == null) _items.Add(addIn = new AddIn(path));
            addIn.Installed = Install == null || Convert.ToBoolean(Install);
            return addIn;
        }

        public IEnumerator GetEnumerator() => _items.ToList().GetEnumerator();
    }

    public class AddIn
    {
        internal readonly string File;
        internal AddIn(string file) { File = file; }
        public string Name => System.IO.Path.GetFileName(File);
        public bool Installed { get; set; }
    }
}
