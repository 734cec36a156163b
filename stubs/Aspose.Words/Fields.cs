// Stand-in for Aspose.Words.Fields (Field, FieldCollection, FieldType), with only the members the parts call:
// simple (w:fldSimple) and complex (w:fldChar) fields of an OpenXml document, unlinked to their result text.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Wordprocessing;

namespace Aspose.Words.Fields
{
    public enum FieldType
    {
        FieldNone,
        FieldIf,
        FieldMergeField,
        FieldDate,
        FieldDocVariable,
        FieldFormTextInput,
        FieldHyperlink,
        FieldRef
    }

    public partial class Field
    {
        private static readonly Dictionary<string, FieldType> codes = new Dictionary<string, FieldType>
        {
            { "IF", FieldType.FieldIf }, { "MERGEFIELD", FieldType.FieldMergeField }, { "DATE", FieldType.FieldDate },
            { "DOCVARIABLE", FieldType.FieldDocVariable }, { "FORMTEXT", FieldType.FieldFormTextInput },
            { "HYPERLINK", FieldType.FieldHyperlink }, { "REF", FieldType.FieldRef }
        };

        internal SimpleField Simple;
        internal FieldChar Begin, Separate, End;
        internal string Code = "";

        public FieldType Type
        {
            get
            {
                var word = Code.Trim().Split(' ').FirstOrDefault()?.ToUpperInvariant() ?? "";
                return codes.TryGetValue(word, out var type) ? type : FieldType.FieldNone;
            }
        }

        /// <summary>Replaces the field with its result: the code and field marks go, the result runs stay.</summary>
        public void Unlink()
        {
            if (Simple != null)
            {
                foreach (var child in Simple.ChildElements.Where(c => !(c is FieldData)).ToList())
                {
                    child.Remove();
                    Simple.InsertBeforeSelf(child);
                }

                Simple.Remove();
                return;
            }

            // A field inside the code of another field that was unlinked first has already gone.
            var root = Begin.Ancestors().LastOrDefault();
            if (!(root is OpenXmlPartRootElement) || End == null)
            {
                return;
            }

            var runs = root.Descendants<Run>().ToList();
            int first = runs.IndexOf(Begin.Parent as Run), codeEnd = runs.IndexOf((Separate ?? End).Parent as Run);
            var touched = new List<Run>();
            for (var i = first; i <= codeEnd; i++)
            {
                if (i > first && i < codeEnd)
                {
                    runs[i].Remove();
                    continue;
                }

                runs[i].Elements<FieldChar>().Where(c => c == Begin || c == Separate).ToList().ForEach(c => c.Remove());
                runs[i].Elements<FieldCode>().ToList().ForEach(c => c.Remove());
                touched.Add(runs[i]);
            }

            var endRun = End.Parent as Run;
            End.Remove();
            touched.Add(endRun);
            touched.Where(r => r != null && r.ChildElements.All(c => c is RunProperties)).ToList().ForEach(r => r.Remove());
        }
    }

    /// <summary>The fields of a range in document order, nested ones included.</summary>
    public partial class FieldCollection : IEnumerable<Field>
    {
        private readonly List<Field> fields = new List<Field>();

        internal FieldCollection(IEnumerable<OpenXmlElement> elements)
        {
            foreach (var element in elements)
            {
                var open = new Stack<Field>();
                foreach (var e in element.Descendants())
                {
                    if (e is SimpleField simple)
                    {
                        fields.Add(new Field { Simple = simple, Code = simple.Instruction?.Value ?? "" });
                    }
                    else if (e is FieldChar mark && mark.FieldCharType != null)
                    {
                        if (mark.FieldCharType.Value == FieldCharValues.Begin)
                        {
                            var field = new Field { Begin = mark };
                            fields.Add(field);
                            open.Push(field);
                        }
                        else if (open.Count > 0 && mark.FieldCharType.Value == FieldCharValues.Separate)
                        {
                            open.Peek().Separate = mark;
                        }
                        else if (open.Count > 0 && mark.FieldCharType.Value == FieldCharValues.End)
                        {
                            open.Pop().End = mark;
                        }
                    }
                    else if (e is FieldCode code && open.Count > 0 && open.Peek().Separate == null)
                    {
                        open.Peek().Code += code.Text;
                    }
                }
            }
        }

        public int Count => fields.Count;

        public IEnumerator<Field> GetEnumerator() => fields.GetEnumerator();

        IEnumerator IEnumerable.GetEnumerator() => fields.GetEnumerator();
    }
}
