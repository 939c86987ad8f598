// The host runner: does the host's part for the plug-in. It loads the plug-in, calls Initialize on its
// IExtensionApplication classes, finds every CommandMethod (public or not, Shared or instance, in modules too)
// and runs a script against an in-memory drawing.
//
// Script lines (# starts a comment):
//   open DRAWING        load a drawing in the stand-in's text format (see stubs/AcadStub/DrawingFile.cs)
//   command NAME        run a command
//   > ANSWER            queue the answer to the next prompt (keyword, text, number, point x,y[,z], entities by
//                       handle, empty = Enter, ESC = cancel)
//   set CONTROL VALUE   set a control of the dialog open at that moment (found by Name, or by Text)
//   click CONTROL       click a button (by Name or Text) of the open dialog; also answers message boxes; a disabled
//                       one is an error;
//                       click GRID[row,col] clicks a cell of a grid
//   show CONTROL        print the text of a control of the open dialog ("CONTROL: TEXT")
//   close               close the open dialog (its title bar's close button)
//   cursor x,y[,z]      move the cursor there (raises Editor.PointMonitor)
//   save FILE           write the drawing in the text format
//   list                print the drawing
//   wms [PORT]          start the web map server stand-in (WmsServer.cs) on 127.0.0.1 (a free port when none is
//                       given), for a WebImgDat.xml that names http://127.0.0.1:PORT/wms
//   elev GRID [PORT]    start the web elevation service stand-in (ElevServer.cs) on 127.0.0.1, answering from the
//                       ESRI ASCII grid GRID (longitude/latitude), for a WebImgDat.xml that names
//                       http://127.0.0.1:PORT/api/v1/lookup (the shipped one names port 8090)
// Paths are taken relative to the script's folder.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using AcApp = Autodesk.AutoCAD.ApplicationServices.Application;

namespace AcadHost
{
    public class Runner
    {
        readonly TextWriter output;
        readonly Dictionary<string, MethodInfo> commands = new Dictionary<string, MethodInfo>(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<Type, object> instances = new Dictionary<Type, object>();
        readonly Queue<string> lines = new Queue<string>();
        string folder = ".";
        WmsServer wms;
        ElevServer elev;
        /// <summary>Errors met while running (a failed command, a control not found ...).</summary>
        public readonly List<string> Errors = new List<string>();

        public Runner(TextWriter output) { this.output = output; Editor.Out = output; Editor.NextAnswer = NextAnswer; }
        /// <summary>The next script line when it is an answer ("> ..."), else nothing.</summary>
        string NextAnswer()
        {
            while (lines.Count > 0 && (lines.Peek().Trim() == "" || lines.Peek().Trim().StartsWith("#"))) lines.Dequeue();
            if (lines.Count == 0 || !lines.Peek().Trim().StartsWith(">")) return null;
            var l = lines.Dequeue().Trim();
            return l.Length > 1 && l[1] == ' ' ? l.Substring(2) : l.Substring(1);
        }
        public IEnumerable<string> Commands => commands.Keys.OrderBy(k => k);

        public void Load(string pluginPath) => Load(Assembly.LoadFrom(pluginPath));
        public void Load(Assembly plugin)
        {
            Type[] types;
            try { types = plugin.GetTypes(); } catch (ReflectionTypeLoadException e) { types = e.Types.Where(t => t != null).ToArray(); }
            if (AcApp.DocumentManager.MdiActiveDocument == null) AcApp.DocumentManager.Add(new Database());
            foreach (var t in types.Where(t => typeof(IExtensionApplication).IsAssignableFrom(t) && !t.IsAbstract && !t.IsInterface))
            {
                var app = (IExtensionApplication)Activator.CreateInstance(t, true);
                app.Initialize(); output.WriteLine("Initialized " + t.FullName);
            }
            const BindingFlags all = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.Instance | BindingFlags.DeclaredOnly;
            foreach (var t in types.Concat(typeof(AcApp).Assembly.GetTypes())) // the host's own commands too (OPTIONS)
                foreach (var m in t.GetMethods(all))
                    foreach (CommandMethodAttribute a in m.GetCustomAttributes(typeof(CommandMethodAttribute), false))
                        commands[a.GlobalName] = m;
            output.WriteLine("Commands: " + string.Join(" ", Commands));
        }

        public void RunFile(string script) { folder = Path.GetDirectoryName(Path.GetFullPath(script)); Run(File.ReadAllLines(script)); }
        public void Run(IEnumerable<string> script, string baseFolder = null)
        {
            if (baseFolder != null) folder = baseFolder;
            foreach (var l in script) lines.Enqueue(l);
            while (lines.Count > 0) Step(lines.Dequeue());
            CloseForms(); wms?.Dispose(); wms = null; elev?.Dispose(); elev = null;
        }
        string PathOf(string p) => Path.IsPathRooted(p) ? p : Path.Combine(folder, p);

        void Step(string raw)
        {
            var line = raw.Trim();
            if (line == "" || line.StartsWith("#")) return;
            if (line.StartsWith(">")) { Editor.Answers.Enqueue(line.Length > 1 && line[1] == ' ' ? line.Substring(2) : line.Substring(1)); return; }
            int sp = line.IndexOf(' '); var verb = sp < 0 ? line : line.Substring(0, sp); var arg = sp < 0 ? "" : line.Substring(sp + 1).Trim();
            switch (verb.ToLowerInvariant())
            {
                case "open":
                    var db = new Database(false, true); db.ReadDwgFile(PathOf(arg), FileShare.Read, true, ""); AcApp.DocumentManager.Add(db);
                    output.WriteLine("Opened " + arg); break;
                case "command": RunCommand(arg); break;
                case "show": DialogLine("show", arg); break;
                case "set": case "click": // a timer of its own: the outer tick is not raised again while it runs
                    using (var timer = new Timer { Interval = 30 }) { timer.Tick += (s, e) => ServeDialog(); timer.Start(); DialogLine(verb.ToLowerInvariant(), arg); }
                    break;
                case "close": var open = TopForm(); if (open == null) Error("no dialog open for: close"); else open.Close(); break;
                case "cursor":
                    var tip = AcApp.DocumentManager.MdiActiveDocument.Editor.MoveCursor((Autodesk.AutoCAD.Geometry.Point3d)DrawingFile.Parse(arg, typeof(Autodesk.AutoCAD.Geometry.Point3d), null));
                    if (tip != "") output.WriteLine("Tooltip: " + tip); break;
                case "save": DrawingFile.Save(AcApp.DocumentManager.MdiActiveDocument.Database, PathOf(arg)); output.WriteLine("Saved " + arg); break;
                case "list": output.Write(DrawingFile.Text(AcApp.DocumentManager.MdiActiveDocument.Database)); break;
                case "wms": wms?.Dispose(); wms = new WmsServer(arg == "" ? 0 : int.Parse(arg)); output.WriteLine("WMS stand-in at " + wms.Url); break;
                case "elev":
                    var ea = arg.Split(' '); elev?.Dispose(); elev = new ElevServer(PathOf(ea[0]), ea.Length > 1 ? int.Parse(ea[1]) : 0);
                    output.WriteLine("Elevation stand-in at " + elev.Url); break;
                default: Error("unknown script line: " + line); break;
            }
        }

        void Error(string m) { Errors.Add(m); output.WriteLine("** " + m); }

        public void RunCommand(string name)
        {
            if (!commands.TryGetValue(name, out var m)) { Error("unknown command " + name); return; }
            output.WriteLine("Command: " + name);
            var timer = new Timer { Interval = 30 };
            timer.Tick += (s, e) => ServeDialog();
            timer.Start();
            try
            {
                object target = null;
                if (!m.IsStatic && !instances.TryGetValue(m.DeclaringType, out target)) instances[m.DeclaringType] = target = Activator.CreateInstance(m.DeclaringType, true);
                m.Invoke(target, null);
            }
            catch (TargetInvocationException e) { Error("command " + name + " failed: " + e.InnerException); }
            finally { timer.Stop(); timer.Dispose(); foreach (var f in served) f.Dispose(); served.Clear(); }
            AcApp.DocumentManager.MdiActiveDocument?.EndCommand(name);
            while (AcApp.PendingCommandCount > 0) RunCommand(AcApp.NextPendingCommand());
        }

        static Form TopForm() => Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Visible);
        readonly HashSet<Form> serving = new HashSet<Form>(); Form shown;
        /// <summary>The dialogs served during a command, disposed when it ends (left to the finalizer, Mono lays out a
        /// dialog whose images are already gone).</summary>
        readonly HashSet<Form> served = new HashSet<Form>();
        /// <summary>A form is ready once its Shown event was raised (Mono keeps that flag) and its Shown handlers are done,
        /// so a form that pumps messages while it loads or is shown gets no script lines before those have run.</summary>
        static bool Ready(Form f) => ((typeof(Form).GetField("shown_raised", BindingFlags.Instance | BindingFlags.NonPublic)?.GetValue(f) as bool?) ?? true) && !InShown();
        /// <summary>True while a form's Shown handlers run (and pump messages) with no dialog opened inside them.</summary>
        static bool InShown()
        {
            var frames = new System.Diagnostics.StackTrace().GetFrames() ?? new System.Diagnostics.StackFrame[0];
            int i = Array.FindIndex(frames, x => x.GetMethod()?.Name == "OnShown" && typeof(Form).IsAssignableFrom(x.GetMethod().DeclaringType));
            return i >= 0 && !frames.Take(i).Any(x => x.GetMethod()?.Name == "RunLoop");
        }
        /// <summary>While a modal dialog is open, takes the script's dialog lines (set, click, >) and acts on it.
        /// A dialog line runs with a timer of its own (Mono's timer does not tick inside its own Tick handler), so that
        /// a dialog it opens (a message box, a file dialog) is served inside that click.</summary>
        void ServeDialog()
        {
            var f = TopForm(); if (f == null || !f.Modal || serving.Contains(f) || !Ready(f)) return;
            if (f != shown) { shown = f; if (MessageText(f) is string msg) output.WriteLine("[" + f.Text + "] " + msg); }
            serving.Add(f); served.Add(f);
            try
            {
                while (lines.Count > 0 && !f.IsDisposed && f.Visible)
                {
                    var l = lines.Peek().Trim();
                    if (l == "" || l.StartsWith("#")) { lines.Dequeue(); continue; }
                    if (l.StartsWith(">")) { Step(lines.Dequeue()); continue; }
                    if (l == "close") { lines.Dequeue(); f.Close(); return; }
                    if (l.StartsWith("set ") || l.StartsWith("show ") || l.StartsWith("click ")) { lines.Dequeue(); Step(l); if (l.StartsWith("click ")) return; continue; }
                    break;
                }
                if (f.IsDisposed || !f.Visible) return;
                Error("dialog '" + f.Text + "' left open by the script: cancelled");
                f.DialogResult = DialogResult.Cancel; f.Close();
            }
            finally { serving.Remove(f); }
        }

        static IEnumerable<Control> Controls(Control c) { foreach (Control k in c.Controls) { yield return k; foreach (var d in Controls(k)) yield return d; } }
        static string Plain(string s) => (s ?? "").Replace("&", "").Trim();

        /// <summary>Finds a control by Name, then by Text; also ToolStrip items and DataGridView cells (GRID[row,col]).</summary>
        void DialogLine(string verb, string arg)
        {
            var f = TopForm();
            if (f == null) { Error("no dialog open for: " + verb + " " + arg); return; }
            var name = verb == "set" ? arg.Split(' ')[0] : arg; var value = verb == "set" && arg.Length > name.Length ? arg.Substring(name.Length + 1) : "";
            int cell = name.IndexOf('[');
            var ctlName = cell < 0 ? name : name.Substring(0, cell);
            var c = Controls(f).FirstOrDefault(k => k.Name == ctlName) ?? Controls(f).FirstOrDefault(k => Plain(k.Text) == Plain(ctlName) && (k is ButtonBase || verb == "set"));
            if (c == null)
            {
                var item = Controls(f).OfType<ToolStrip>().SelectMany(t => Items(t.Items)).FirstOrDefault(i => i.Name == name || Plain(i.Text) == Plain(name));
                if (item != null && verb == "click") { if (item.Enabled) item.PerformClick(); else Error(name + " is disabled"); return; }
                if (item is ToolStripTextBox tt && verb == "set") { tt.Text = value; return; }
                if (item is ToolStripComboBox tc && verb == "set") { tc.SelectedIndex = tc.FindStringExact(value); if (tc.SelectedIndex < 0) Error("no item " + value + " in " + name); return; }
                if (FileDialogLine(f, verb, name, value)) return;
                Error("no control " + name + " in dialog '" + f.Text + "'"); return;
            }
            if (verb == "show") { output.WriteLine(name + ": " + c.Text); return; }
            if (verb == "click")
            {
                if (!c.Enabled) Error(name + " is disabled");
                else if (c is Button b && b.CanSelect) b.PerformClick();
                else if (c is DataGridView dg && cell > 0)
                {   // click GRID[row,col]: a click on that cell
                    var at = name.Substring(cell + 1).TrimEnd(']').Split(','); int row = int.Parse(at[0]), col = int.TryParse(at[1], out var n) ? n : dg.Columns[at[1]].Index;
                    typeof(DataGridView).GetMethod("OnCellClick", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(dg, new object[] { new DataGridViewCellEventArgs(col, row) });
                }
                else InvokeOn(c, "OnClick"); // a button on a hidden tab page too
                return;
            }
            switch (c)
            {
                case DataGridView g when cell > 0:
                    var rc = name.Substring(cell + 1).TrimEnd(']').Split(','); int r = int.Parse(rc[0]); var col = rc[1];
                    while (g.Rows.Count <= r + (g.AllowUserToAddRows ? 1 : 0)) g.Rows.Add();
                    var gc = int.TryParse(col, out var ci) ? g.Rows[r].Cells[ci] : g.Rows[r].Cells[col];
                    g.CurrentCell = gc;
                    // a text cell is typed into, so the grid raises its edit events
                    if (gc is DataGridViewTextBoxCell && g.BeginEdit(false) && g.EditingControl is TextBox tb) tb.Text = value; else gc.Value = value;
                    g.EndEdit(); break;
                case CheckBox k: k.Checked = bool.Parse(value); break;
                case RadioButton rb: rb.Checked = bool.Parse(value); break;
                case NumericUpDown n: n.Value = decimal.Parse(value, System.Globalization.CultureInfo.InvariantCulture); break;
                case ComboBox cb when cb.DropDownStyle == ComboBoxStyle.DropDownList:
                    int idx = cb.FindStringExact(value); if (idx < 0) Error("no item " + value + " in " + name); else cb.SelectedIndex = idx; break;
                case ListBox lb: int li = lb.FindStringExact(value); if (li < 0) Error("no item " + value + " in " + name); else lb.SelectedIndex = li; break;
                default: c.Text = value; InvokeOn(c, "OnValidated"); break;
            }
        }
        static IEnumerable<ToolStripItem> Items(ToolStripItemCollection items)
        {
            foreach (ToolStripItem i in items) { yield return i; if (i is ToolStripDropDownItem d) foreach (var j in Items(d.DropDownItems)) yield return j; }
        }
        static void InvokeOn(Control c, string method) => c.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic, null, new[] { typeof(EventArgs) }, null)?.Invoke(c, new object[] { EventArgs.Empty });
        /// <summary>The text of a message box (Mono draws it, so it is read from the form).</summary>
        static string MessageText(Form f) => f.GetType().GetField("msgbox_text", BindingFlags.Instance | BindingFlags.NonPublic)?.GetValue(f) as string;
        /// <summary>File dialogs: "set FileName PATH" types the file name, "click Open/Save" accepts.</summary>
        bool FileDialogLine(Form f, string verb, string name, string value)
        {
            if (verb != "set" || name != "FileName") return false;
            // Mono's file dialog: the file name is the one editable combo box (the file type and folder lists are not)
            var combo = Controls(f).OfType<ComboBox>().FirstOrDefault(k => k.GetType() == typeof(ComboBox) && k.DropDownStyle == ComboBoxStyle.DropDown);
            if (combo == null) return false;
            // it starts in the Desktop folder and refuses every name while that folder is missing
            Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory));
            combo.Text = value.StartsWith("\"") ? value : PathOf(value); return true; // "A" "B": several files
        }

        void CloseForms()
        {
            foreach (var f in Application.OpenForms.Cast<Form>().ToList()) if (!f.Modal) f.Close();
        }
    }

    public static class Program
    {
        [STAThread]
        public static int Main(string[] args)
        {
            if (args.Length < 1) { Console.Error.WriteLine("usage: AcadHost.exe PLUGIN.dll [SCRIPT]"); return 2; }
            var r = new Runner(Console.Out);
            r.Load(Path.GetFullPath(args[0]));
            if (args.Length > 1) r.RunFile(args[1]);
            // the host's end: the forms and palettes still open (a closed palette only hides) are disposed
            foreach (var f in Application.OpenForms.Cast<Form>().ToList()) f.Dispose();
            return r.Errors.Count == 0 ? 0 : 1;
        }
    }
}
