// Stand-in for the host's Options dialog: before it is shown, the host raises DisplayingOptionDialog so that
// plug-ins add their pages (AddTab); OK calls each page's OK action. The host's OPTIONS command shows it.
// Also the main window's Focus (what the photo palette brings to the front after a zoom).
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public delegate void TabbedDialogAction();
    public delegate void TabbedDialogEventHandler(object sender, TabbedDialogEventArgs e);

    public partial class TabbedDialogExtension
    {
        internal readonly Control Page; internal readonly TabbedDialogAction OnOK;
        public TabbedDialogExtension(Control control, TabbedDialogAction onOK) { Page = control; OnOK = onOK; }
    }

    public partial class TabbedDialogEventArgs : EventArgs
    {
        internal readonly List<KeyValuePair<string, TabbedDialogExtension>> Tabs = new List<KeyValuePair<string, TabbedDialogExtension>>();
        public void AddTab(string name, TabbedDialogExtension extension) => Tabs.Add(new KeyValuePair<string, TabbedDialogExtension>(name, extension));
    }

    public static partial class Application
    {
        public static event TabbedDialogEventHandler DisplayingOptionDialog;

        /// <summary>The host's Options dialog: a tab per page the plug-ins add, OK and Cancel.</summary>
        [CommandMethod("OPTIONS")]
        static void Options()
        {
            var args = new TabbedDialogEventArgs();
            DisplayingOptionDialog?.Invoke(null, args);
            using (var form = new Form { Text = "Options", Width = 640, Height = 560 })
            {
                var tabs = new TabControl { Dock = DockStyle.Fill };
                foreach (var t in args.Tabs) { var p = new TabPage(t.Key); t.Value.Page.Dock = DockStyle.Fill; p.Controls.Add(t.Value.Page); tabs.TabPages.Add(p); }
                var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
                var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Dock = DockStyle.Bottom };
                form.Controls.Add(tabs); form.Controls.Add(ok); form.Controls.Add(cancel);
                form.AcceptButton = ok; form.CancelButton = cancel;
                if (ShowModalDialog(form) == DialogResult.OK) foreach (var t in args.Tabs) t.Value.OnOK?.Invoke();
            }
        }
    }
}

namespace Autodesk.AutoCAD.ApplicationServices
{
    public partial class Window
    {
        /// <summary>Gives the host's window the focus (the stand-in has no window of its own: nothing to do).</summary>
        public void Focus() { }
    }
}
