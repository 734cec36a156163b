// Stand-in for Word's Document (Microsoft.Office.Interop.Word): the document's text, content controls, bookmarks,
// fields, tables, variables, properties and custom XML parts held in memory; only the members the parts call.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.Word
{
    public partial class Document : _Document
    {
        private static int _untitled;
        internal readonly Story Main;
        internal readonly List<ContentControl> Controls = new List<ContentControl>();
        internal readonly List<Field> FieldList = new List<Field>();
        internal readonly List<Table> TableList = new List<Table>();
        internal readonly Dictionary<string, Range> BookmarkMap = new Dictionary<string, Range>(StringComparer.OrdinalIgnoreCase);
        internal readonly Dictionary<string, string> VariableMap = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        internal readonly Dictionary<WdStoryType, Story> Stories = new Dictionary<WdStoryType, Story>();
        private string _password;

        internal Document(ApplicationClass app, string fullName)
        {
            App = app;
            Main = new Story(this);
            FullName = fullName ?? "Document" + (++_untitled);
            CustomXMLParts = new CustomXMLParts();
            CustomXMLParts.Changed += part => RefreshMappings();
            Saved = true;
        }

        internal readonly ApplicationClass App;
        public Application Application => App;

        /// <summary>Word's internal number of an open document.</summary>
        public int DocID { get; } = ++_docIds;
        private static int _docIds;
        public string FullName { get; private set; }
        public string Name => System.IO.Path.GetFileName(FullName);
        public string Path => System.IO.Path.GetDirectoryName(FullName) ?? "";
        public bool Saved { get; set; }
        public bool ReadOnly { get; internal set; }
        public CustomXMLParts CustomXMLParts { get; }

        public Range Content => new Range(Main, 0, Main.Length);

        public Range Range(object Start = null, object End = null) =>
            new Range(Main, Start == null ? 0 : System.Convert.ToInt32(Start), End == null ? Main.Length : System.Convert.ToInt32(End));

        public Window ActiveWindow => Application.ActiveWindow;
        public Characters Characters => new Characters(Content);
        public Windows Windows => new Windows(Application.ActiveWindow);
        public Microsoft.Office.Core.DocumentProperties BuiltInDocumentProperties { get; } = new Microsoft.Office.Core.DocumentProperties(true);
        public bool UpdateStylesOnOpen { get; set; }

        /// <summary>The stand-in has no spelling or grammar checker.</summary>
        public void CheckSpelling(object CustomDictionary = null, object IgnoreUppercase = null, object AlwaysSuggest = null) { }
        public void CheckGrammar() { }

        /// <summary>Word asks the add-ins (DocumentBeforePrint) first; the stand-in has no printer, so nothing is printed.</summary>
        public void PrintOut(object Background = null, object Append = null, object Range = null, object OutputFileName = null,
            object From = null, object To = null, object Item = null, object Copies = null, object Pages = null) => App.RaiseBeforePrint(this);

        /// <summary>Word's statistics of the text: 0 words, 1 lines (one a paragraph here), 2 pages, 3 characters without spaces, 4 paragraphs.</summary>
        public int ComputeStatistics(int Statistic, object IncludeFootnotesAndEndnotes = null)
        {
            var text = Main.Text.ToString();
            var paragraphs = text.Split('\r').Count(p => p.Trim().Length > 0);
            switch (Statistic)
            {
                case 0: return text.Split((char[])null, StringSplitOptions.RemoveEmptyEntries).Length;
                case 1: return paragraphs;
                case 2: return 1 + text.Count(c => c == '\f');
                case 3: return text.Count(c => !char.IsWhiteSpace(c));
                case 4: return paragraphs;
                default: throw new System.Runtime.InteropServices.COMException("Bad statistic " + Statistic);
            }
        }
        public Shapes Shapes { get; } = new Shapes();
        public MailMerge MailMerge => _mailMerge ?? (_mailMerge = new MailMerge { Document = this });
        private MailMerge _mailMerge;
        public bool FormsDesign { get; private set; }
        public void ToggleFormsDesign() => FormsDesign = !FormsDesign;
        internal readonly List<Comment> CommentList = new List<Comment>();
        internal readonly List<(Range Range, WdColorIndex Color)> Highlights = new List<(Range, WdColorIndex)>();

        /// <summary>The export is the PDF that SaveAs writes for the PDF format.</summary>
        public void ExportAsFixedFormat(string OutputFileName, WdExportFormat ExportFormat, bool OpenAfterExport = false,
            WdExportOptimizeFor OptimizeFor = WdExportOptimizeFor.wdExportOptimizeForPrint, WdExportRange Range = WdExportRange.wdExportAllDocument,
            int From = 1, int To = 1, WdExportItem Item = WdExportItem.wdExportDocumentContent, bool IncludeDocProps = false, bool KeepIRM = true,
            WdExportCreateBookmarks CreateBookmarks = WdExportCreateBookmarks.wdExportCreateNoBookmarks, bool DocStructureTags = true,
            bool BitmapMissingFonts = true, bool UseISO19005_1 = false, object FixedFormatExtClassPtr = null) =>
            DocumentFile.WritePdf(this, OutputFileName);
        public Bookmarks Bookmarks => new Bookmarks(this, null);
        public Fields Fields => new Fields(this, Main, 0, Main.Length);
        public Tables Tables => new Tables(this, TableList.Where(t => t.Story == Main));
        public Paragraphs Paragraphs => Content.Paragraphs;
        public Variables Variables => new Variables(this);
        public StoryRanges StoryRanges => new StoryRanges(this);
        public Sections Sections => new Sections(this);
        public Styles Styles { get; } = new Styles();
        public dynamic DefaultTableStyle { get; private set; }
        public Template AttachedTemplate { get; set; } = new Template("Normal.dotm");
        public int CompatibilityMode { get; private set; } = 15;
        public WdProtectionType ProtectionType { get; private set; } = WdProtectionType.wdNoProtection;

        internal Story StoryOf(WdStoryType type)
        {
            if (type == WdStoryType.wdMainTextStory) return Main;
            if (!Stories.TryGetValue(type, out var story)) Stories[type] = story = new Story(this, type);
            return story;
        }

        public void SetDefaultTableStyle(ref object Style, bool SetInTemplate) => DefaultTableStyle = Style;

        /// <summary>Brings an older document up to the current Word's compatibility mode.</summary>
        public void Convert() => CompatibilityMode = 15;

        public void Protect(WdProtectionType Type, object NoReset = null, object Password = null, object UseIRM = null, object EnforceStyleLock = null)
        {
            if (ProtectionType != WdProtectionType.wdNoProtection) throw new System.Runtime.InteropServices.COMException("The document is already protected.");
            ProtectionType = Type;
            _password = Password as string;
        }

        public void Unprotect(object Password = null)
        {
            if (ProtectionType == WdProtectionType.wdNoProtection) return;
            if (!string.IsNullOrEmpty(_password) && !Equals(Password as string, _password)) throw new System.Runtime.InteropServices.COMException("The password is incorrect.");
            ProtectionType = WdProtectionType.wdNoProtection;
            _password = null;
        }

        public ContentControls ContentControls => new ContentControls(this, Controls);

        public ContentControls SelectContentControlsByTitle(string Title) => new ContentControls(this, Controls.Where(c => c.Title == Title));

        public ContentControls SelectContentControlsByTag(string Tag) => new ContentControls(this, Controls.Where(c => c.Tag == Tag));

        public void Activate() => App._active = this;

        public void Save()
        {
            if (!File.Exists(FullName) && !System.IO.Path.IsPathRooted(FullName)) throw new InvalidOperationException("The document has no file yet: use SaveAs.");
            SaveAs2(FullName);
        }

        public void SaveAs2(object FileName = null, object FileFormat = null, object LockComments = null, object Password = null,
            object AddToRecentFiles = null, object WritePassword = null, object ReadOnlyRecommended = null, object EmbedTrueTypeFonts = null,
            object SaveNativePictureFormat = null, object SaveFormsData = null, object SaveAsAOCELetter = null, object Encoding = null,
            object InsertLineBreaks = null, object AllowSubstitutions = null, object LineEnding = null, object AddBiDiMarks = null,
            object CompatibilityMode = null)
        {
            if (!App.RaiseBeforeSave(this, false)) return;
            var path = System.IO.Path.GetFullPath(System.Convert.ToString(FileName ?? FullName));
            var format = FileFormat == null ? WdSaveFormat.wdFormatDocumentDefault : (WdSaveFormat)System.Convert.ToInt32(FileFormat);
            if (format == WdSaveFormat.wdFormatHTML || format == WdSaveFormat.wdFormatFilteredHTML) DocumentFile.WriteHtml(this, path);
            else if (format == WdSaveFormat.wdFormatPDF) DocumentFile.WritePdf(this, path);
            else DocumentFile.Write(this, path);
            FullName = path;
            Saved = true;
        }

        public void SaveAs(object FileName = null, object FileFormat = null, object LockComments = null, object Password = null,
            object AddToRecentFiles = null, object WritePassword = null, object ReadOnlyRecommended = null, object EmbedTrueTypeFonts = null,
            object SaveNativePictureFormat = null, object SaveFormsData = null, object SaveAsAOCELetter = null, object Encoding = null,
            object InsertLineBreaks = null, object AllowSubstitutions = null, object LineEnding = null, object AddBiDiMarks = null) =>
            SaveAs2(FileName, FileFormat);

        public void Close(object SaveChanges = null, object OriginalFormat = null, object RouteDocument = null)
        {
            if (!App.RaiseBeforeClose(this)) return;
            if (SaveChanges != null && System.Convert.ToInt32(SaveChanges) == (int)WdSaveOptions.wdSaveChanges && !Saved) Save();
            App.Closed(this);
        }

        internal void LoadFrom(string path) => DocumentFile.Read(this, path);

        /// <summary>Typing in a mapped content control writes its text to the bound node, as in Word.</summary>
        internal void WriteBack(Range edited)
        {
            foreach (var cc in Controls.Where(c => c.XMLMapping.IsMapped && edited.InRange(c.Anchor)).ToList())
            {
                var node = cc.XMLMapping.ValueNode();
                if (node != null && cc.Type != WdContentControlType.wdContentControlCheckBox && node.Text != cc.Anchor.Text) node.Text = cc.Anchor.Text;
            }
        }

        /// <summary>Shows in each mapped content control the text of the node it is bound to.</summary>
        internal void RefreshMappings()
        {
            foreach (var cc in Controls.ToList())
                cc.XMLMapping.Refresh();
        }
    }
}
