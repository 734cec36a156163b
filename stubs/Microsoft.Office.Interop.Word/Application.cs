// Stand-in for Word's Application and Documents (Microsoft.Office.Interop.Word): an in-memory Word that
// CreateObject("Word.Application") or new Application() makes; only the members the parts call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    public delegate void ApplicationEvents4_DocumentBeforeSaveEventHandler(Document Doc, ref bool SaveAsUI, ref bool Cancel);
    public delegate void ApplicationEvents4_DocumentBeforeCloseEventHandler(Document Doc, ref bool Cancel);
    public delegate void ApplicationEvents4_DocumentOpenEventHandler(Document Doc);
    public delegate void ApplicationEvents4_NewDocumentEventHandler(Document Doc);
    public delegate void ApplicationEvents4_DocumentChangeEventHandler();
    public delegate void ApplicationEvents4_QuitEventHandler();
    public delegate void ApplicationEvents4_DocumentBeforePrintEventHandler(Document Doc, ref bool Cancel);
    public delegate void ApplicationEvents4_ProtectedViewWindowOpenEventHandler(ProtectedViewWindow PvWindow);
    public delegate void ApplicationEvents4_ProtectedViewWindowBeforeCloseEventHandler(ProtectedViewWindow PvWindow, int CloseReason, ref bool Cancel);

    /// <summary>Word's application, an interface with its coclass as in Word, since its Quit is both a method and an event.</summary>
    [ComImport, Guid("00020970-0000-0000-C000-000000000046"), CoClass(typeof(ApplicationClass))]
    public interface Application : _Application, ApplicationEvents4_Event { }

    public interface _Application
    {
        Documents Documents { get; }
        Selection Selection { get; }
        bool Visible { get; set; }
        bool ScreenUpdating { get; set; }
        string Name { get; }
        string Version { get; }
        string Caption { get; set; }
        string StatusBar { get; set; }
        int WindowState { get; set; }
        Document ActiveDocument { get; }
        Window ActiveWindow { get; }
        Templates Templates { get; }
        AddIns AddIns { get; }
        Microsoft.Office.Core.LanguageSettings LanguageSettings { get; }
        ProtectedViewWindow ActiveProtectedViewWindow { get; }
        void ScreenRefresh();
        void Quit(object SaveChanges = null, object OriginalFormat = null, object RouteDocument = null);
    }

    public interface ApplicationEvents4_Event
    {
        event ApplicationEvents4_DocumentBeforeSaveEventHandler DocumentBeforeSave;
        event ApplicationEvents4_DocumentBeforeCloseEventHandler DocumentBeforeClose;
        event ApplicationEvents4_DocumentBeforePrintEventHandler DocumentBeforePrint;
        event ApplicationEvents4_DocumentOpenEventHandler DocumentOpen;
        event ApplicationEvents4_NewDocumentEventHandler NewDocument;
        event ApplicationEvents4_DocumentChangeEventHandler DocumentChange;
        event ApplicationEvents4_QuitEventHandler Quit;
        event ApplicationEvents4_ProtectedViewWindowOpenEventHandler ProtectedViewWindowOpen;
        event ApplicationEvents4_ProtectedViewWindowBeforeCloseEventHandler ProtectedViewWindowBeforeClose;
    }

    [ProgId("Word.Application")]
    public partial class ApplicationClass : Application
    {
        public ApplicationClass()
        {
            Documents = new Documents(this);
            Selection = new Selection(this);
        }

        public Documents Documents { get; }
        public Window ActiveWindow => _window ?? (_window = new Window(this));
        private Window _window;
        public Microsoft.Office.Core.LanguageSettings LanguageSettings { get; } = new Microsoft.Office.Core.LanguageSettings();

        /// <summary>What Range.Copy put on Word's clipboard.</summary>
        internal static string Clipboard;
        public Templates Templates => new Templates(Documents.Items.Select(d => d.AttachedTemplate).Distinct());
        public Selection Selection { get; }
        public bool Visible { get; set; }
        public bool ScreenUpdating { get; set; } = true;
        public string Name => "Microsoft Word";
        public string Caption { get; set; } = "Microsoft Word";
        public string StatusBar { get; set; }
        public int WindowState { get; set; }
        public ProtectedViewWindow ActiveProtectedViewWindow => null;
        public void ScreenRefresh() { }
        public Options Options { get; } = new Options();
        public Template NormalTemplate { get; } = new Template("Normal.dotm");
        public int BackgroundSavingStatus => 0;
        public int DisplayAlerts { get; set; } = -1;
        public bool PrintPreview { get; set; }
        public string ActivePrinter { get; set; } = "";
        public bool CheckLanguage { get; set; } = true;
        public Microsoft.Office.Core.COMAddIns COMAddIns { get; } = new Microsoft.Office.Core.COMAddIns();
        public Microsoft.Office.Core.CommandBars CommandBars { get; } = new Microsoft.Office.Core.CommandBars();
        public void Activate() { }
        public bool IsObjectValid(object Object) => Object != null;

        /// <summary>Word runs a macro of a loaded template; the stand-in loads none, so this fails as Word does for a missing macro.</summary>
        public object Run(string MacroName, params object[] args) =>
            throw new COMException("Unable to run the specified macro (" + MacroName + "): the macro cannot be found.");
        public string Version => "16.0";

        public Document ActiveDocument
        {
            get
            {
                if (_active == null || !Documents.Items.Contains(_active)) throw new COMException("This command is not available because no document is open.");
                return _active;
            }
        }

        internal Document _active;

        public event ApplicationEvents4_DocumentBeforeSaveEventHandler DocumentBeforeSave;
        public event ApplicationEvents4_DocumentBeforeCloseEventHandler DocumentBeforeClose;
        public event ApplicationEvents4_DocumentOpenEventHandler DocumentOpen;
        public event ApplicationEvents4_NewDocumentEventHandler NewDocument;
        public event ApplicationEvents4_DocumentChangeEventHandler DocumentChange;
        public event ApplicationEvents4_DocumentBeforePrintEventHandler DocumentBeforePrint;
        public event ApplicationEvents4_ProtectedViewWindowOpenEventHandler ProtectedViewWindowOpen;
        public event ApplicationEvents4_ProtectedViewWindowBeforeCloseEventHandler ProtectedViewWindowBeforeClose;
        private ApplicationEvents4_QuitEventHandler _quit;
        event ApplicationEvents4_QuitEventHandler ApplicationEvents4_Event.Quit { add => _quit += value; remove => _quit -= value; }

        internal void Activate(Document doc)
        {
            _active = doc;
            Selection.SetRange(doc.Main, 0, 0);
            DocumentChange?.Invoke();
        }

        internal void RaiseOpen(Document doc) => DocumentOpen?.Invoke(doc);
        internal void RaiseNew(Document doc) => NewDocument?.Invoke(doc);

        internal bool RaiseBeforeSave(Document doc, bool saveAsUI)
        {
            bool cancel = false;
            DocumentBeforeSave?.Invoke(doc, ref saveAsUI, ref cancel);
            return !cancel;
        }

        internal bool RaiseBeforePrint(Document doc)
        {
            bool cancel = false;
            DocumentBeforePrint?.Invoke(doc, ref cancel);
            return !cancel;
        }

        internal bool RaiseBeforeClose(Document doc)
        {
            bool cancel = false;
            DocumentBeforeClose?.Invoke(doc, ref cancel);
            return !cancel;
        }

        internal void Closed(Document doc)
        {
            Documents.Items.Remove(doc);
            if (_active == doc)
            {
                _active = Documents.Items.LastOrDefault();
                if (_active != null) Selection.SetRange(_active.Main, 0, 0);
                DocumentChange?.Invoke();
            }
        }

        public void Quit(object SaveChanges = null, object OriginalFormat = null, object RouteDocument = null)
        {
            foreach (var doc in Documents.Items.ToList()) doc.Close(SaveChanges);
            _quit?.Invoke();
        }
    }

    public partial class Documents : IEnumerable
    {
        private readonly ApplicationClass _app;
        internal readonly List<Document> Items = new List<Document>();

        internal Documents(ApplicationClass app) { _app = app; }

        public int Count => Items.Count;

        public Document this[object Index] =>
            Index is string name ? Items.First(d => string.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase) || string.Equals(d.FullName, name, StringComparison.OrdinalIgnoreCase))
                                 : Items[Convert.ToInt32(Index) - 1];

        public Document Add(object Template = null, object NewTemplate = null, object DocumentType = null, object Visible = null)
        {
            var doc = new Document(_app, null);
            if (Template is string path && File.Exists(path)) doc.LoadFrom(path);
            Items.Add(doc);
            _app.Activate(doc);
            _app.RaiseNew(doc);
            return doc;
        }

        /// <summary>Opens a file a test or try made: a file the stand-in saved, or plain text.</summary>
        public Document Open(object FileName, object ConfirmConversions = null, object ReadOnly = null, object AddToRecentFiles = null,
            object PasswordDocument = null, object PasswordTemplate = null, object Revert = null, object WritePasswordDocument = null,
            object WritePasswordTemplate = null, object Format = null, object Encoding = null, object Visible = null,
            object OpenAndRepair = null, object DocumentDirection = null, object NoEncodingDialog = null, object XMLTransform = null)
        {
            var path = Path.GetFullPath(Convert.ToString(FileName));
            if (!File.Exists(path)) throw new COMException("Sorry, we couldn't find your file. (" + path + ")");
            var doc = new Document(_app, path) { ReadOnly = ReadOnly is bool ro && ro };
            doc.LoadFrom(path);
            Items.Add(doc);
            _app.Activate(doc);
            _app.RaiseOpen(doc);
            return doc;
        }

        /// <summary>Open with the file name as a string, which Visual Basic callers pick over the by-reference form.</summary>
        public Document Open(string FileName, object ConfirmConversions = null, object ReadOnly = null, object AddToRecentFiles = null,
            object PasswordDocument = null, object PasswordTemplate = null, object Revert = null, object WritePasswordDocument = null,
            object WritePasswordTemplate = null, object Format = null, object Encoding = null, object Visible = null,
            object OpenAndRepair = null, object DocumentDirection = null, object NoEncodingDialog = null, object XMLTransform = null) =>
            Open((object)FileName, ConfirmConversions, ReadOnly, AddToRecentFiles, PasswordDocument, PasswordTemplate, Revert, WritePasswordDocument,
                WritePasswordTemplate, Format, Encoding, Visible, OpenAndRepair, DocumentDirection, NoEncodingDialog, XMLTransform);

        public IEnumerator GetEnumerator() => Items.ToList().GetEnumerator();
    }
}
