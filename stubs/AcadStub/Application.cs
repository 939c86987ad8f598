// Stand-in for the host application (Autodesk.AutoCAD.ApplicationServices): one document manager with the
// documents the host runner opens, system variables kept in the active drawing, modal dialogs shown as
// WinForms dialogs.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public partial class DocumentLock : IDisposable { public void Dispose() { } }
    public enum DocumentLockMode { Write = 4, ExclusiveWrite = 8, ProtectedAutoWrite = 20, AutoWrite = 2, NotLocked = 1, Read = 32 }

    public partial class Document
    {
        public Document(Database db) { Database = db; Editor = new Editor(this); HostApplicationServices.WorkingDatabase = db; }
        public Database Database { get; }
        public Editor Editor { get; }
        public string Name => Database.Filename;
        public bool IsReadOnly => false;
        public bool IsActive => Application.DocumentManager.MdiActiveDocument == this;
        /// <summary>
        /// LockDocument takes no lock in this stub, and disposing the returned DocumentLock does
        /// nothing, whereas AutoCAD locks the document until that object is disposed.
        /// </summary>
        public DocumentLock LockDocument() => new DocumentLock();
        public DocumentLock LockDocument(DocumentLockMode m, string globalCommand, string localCommand, bool promptIfFails) => new DocumentLock();
        public Hashtable UserData { get; } = new Hashtable();
        public TransactionManager TransactionManager => Database.TransactionManager;
        internal ViewTableRecord View = new ViewTableRecord();
        /// <summary>
        /// The command is trimmed and queued, and the other three arguments are ignored; AutoCAD
        /// sends the string as typed, where a trailing space or newline acts as Enter.
        /// </summary>
        public void SendStringToExecute(string command, bool activate, bool wrapUpInactiveDoc, bool echoCommand) => Application.PendingCommands.Enqueue(command.Trim());
        public event EventHandler CommandEnded;
        public event EventHandler CommandWillStart;
        public event EventHandler BeginDocumentClose;
        public event EventHandler CloseWillStart;
        public void CloseAndDiscard() => Application.DocumentManager.Close(this);
    }

    public partial class DocumentCollectionEventArgs : EventArgs
    {
        public DocumentCollectionEventArgs(Document d) { Document = d; }
        public Document Document { get; }
    }
    public delegate void DocumentCollectionEventHandler(object sender, DocumentCollectionEventArgs e);

    public partial class DocumentCollection : IEnumerable
    {
        readonly List<Document> docs = new List<Document>();
        Document active;
        public Document MdiActiveDocument
        {
            get => active;
            set { active = value; HostApplicationServices.WorkingDatabase = value?.Database; if (value != null) DocumentBecameCurrent?.Invoke(this, new DocumentCollectionEventArgs(value)); }
        }
        public Document CurrentDocument => active;
        public int Count => docs.Count;
        public bool IsApplicationContext => false;
        public event DocumentCollectionEventHandler DocumentCreated;
        public event DocumentCollectionEventHandler DocumentBecameCurrent;
        public event DocumentCollectionEventHandler DocumentToBeDestroyed;
        public event DocumentCollectionEventHandler DocumentActivated;
        /// <summary>Makes the drawing the active document (used by the host runner's "open").</summary>
        public Document Add(Database db)
        {
            var d = new Document(db); docs.Add(d); DocumentCreated?.Invoke(this, new DocumentCollectionEventArgs(d)); MdiActiveDocument = d; return d;
        }
        public Document Add(string template) => Add(new Database());
        public Document Open(string file) { var db = new Database(false, true); db.ReadDwgFile(file, System.IO.FileShare.Read, true, ""); return Add(db); }
        /// <summary>
        /// readOnly is ignored, so the document opens writable and IsReadOnly stays false, unlike
        /// AutoCAD, which opens it read-only.
        /// </summary>
        public Document Open(string file, bool readOnly) => Open(file);
        internal void Close(Document d)
        {
            DocumentToBeDestroyed?.Invoke(this, new DocumentCollectionEventArgs(d)); docs.Remove(d);
            if (active == d) MdiActiveDocument = docs.LastOrDefault();
        }
        public Document GetDocument(Database db) => docs.FirstOrDefault(d => d.Database == db);
        public IEnumerator GetEnumerator() => docs.ToList().GetEnumerator();
    }

    public partial class Window
    {
        public IntPtr Handle => IntPtr.Zero;
        public System.Drawing.Size DeviceIndependentSize => new System.Drawing.Size(1280, 1024);
        public System.Drawing.Point DeviceIndependentLocation => new System.Drawing.Point(0, 0);
        public string Text { get; set; } = "Host";
    }

    public static partial class Application
    {
        public static DocumentCollection DocumentManager { get; } = new DocumentCollection();
        public static Window MainWindow { get; } = new Window();
        public static string Version => "24.3";
        internal static readonly Queue<string> PendingCommands = new Queue<string>();
        /// <summary>Commands sent with SendStringToExecute, run by the host runner after the current one.</summary>
        public static int PendingCommandCount => PendingCommands.Count;
        public static string NextPendingCommand() => PendingCommands.Dequeue();
        /// <summary>Session variables that a drawing does not hold.</summary>
        static readonly Dictionary<string, object> session = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
        { ["COLORTHEME"] = (short)0, ["ACADVER"] = "24.3s", ["PRODUCT"] = "Host", ["PROGRAM"] = "host", ["LOCALE"] = "ENU", ["DELOBJ"] = (short)3 };
        static Dictionary<string, object> Vars(string name)
        {
            var db = DocumentManager.MdiActiveDocument?.Database;
            return db != null && db.Variables.ContainsKey(name) || !session.ContainsKey(name) && db != null ? db.Variables : session;
        }
        public static object GetSystemVariable(string name)
        {
            if (name.Equals("DWGPREFIX", StringComparison.OrdinalIgnoreCase) || name.Equals("DWGNAME", StringComparison.OrdinalIgnoreCase))
            {
                var f = DocumentManager.MdiActiveDocument?.Database.Filename ?? "";
                if (f != "") return name.ToUpperInvariant() == "DWGNAME" ? System.IO.Path.GetFileName(f) : System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(f)) + System.IO.Path.DirectorySeparatorChar;
            }
            return Vars(name).TryGetValue(name, out var v) ? v : throw new ArgumentException("unknown system variable " + name);
        }
        public static void SetSystemVariable(string name, object value) => Vars(name)[name] = value;
        public static void UpdateScreen() { }
        public static void DoEvents() => System.Windows.Forms.Application.DoEvents();
        public static event EventHandler Idle;
        public static event EventHandler QuitWillStart;
        /// <summary>
        /// Owner and persist are ignored here; in AutoCAD, persist keeps the dialog's size and
        /// position between showings.
        /// </summary>
        public static DialogResult ShowModalDialog(Form f) => f.ShowDialog();
        public static DialogResult ShowModalDialog(IWin32Window owner, Form f) => f.ShowDialog();
        public static DialogResult ShowModalDialog(IWin32Window owner, Form f, bool persist) => f.ShowDialog();
        public static void ShowModelessDialog(Form f) => f.Show();
        public static void ShowModelessDialog(IWin32Window owner, Form f) => f.Show();
        public static void ShowModelessDialog(IWin32Window owner, Form f, bool persist) => f.Show();
        /// <summary>
        /// In this stub the alert goes to the active editor as a line of text, and nothing happens
        /// without an active document, whereas AutoCAD shows a modal alert box.
        /// </summary>
        public static void ShowAlertDialog(string message) => DocumentManager.MdiActiveDocument?.Editor.WriteMessage("[alert] " + message + "\n");
        /// <summary>
        /// This is null in the stub, whereas AutoCAD hands out its COM application and preferences
        /// objects.
        /// </summary>
        public static object AcadApplication => null;
        public static object Preferences => null;
    }
}

namespace Autodesk.AutoCAD.ApplicationServices.Core
{
    /// <summary>The same application object under its Core name.</summary>
    public static partial class Application
    {
        public static ApplicationServices.DocumentCollection DocumentManager => ApplicationServices.Application.DocumentManager;
        public static ApplicationServices.Window MainWindow => ApplicationServices.Application.MainWindow;
        public static object GetSystemVariable(string name) => ApplicationServices.Application.GetSystemVariable(name);
        public static void SetSystemVariable(string name, object value) => ApplicationServices.Application.SetSystemVariable(name, value);
        public static void UpdateScreen() { }
        public static DialogResult ShowModalDialog(Form f) => f.ShowDialog();
        public static DialogResult ShowModalDialog(IWin32Window owner, Form f, bool persist) => f.ShowDialog();
        public static void ShowAlertDialog(string message) => ApplicationServices.Application.ShowAlertDialog(message);
    }
}
