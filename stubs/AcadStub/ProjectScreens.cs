// Stand-ins for what the coordinate-system screens need of the host besides the coordinate library: palettes
// (Autodesk.AutoCAD.Windows.PaletteSet, a modeless window holding a panel), the end-of-command event of a document
// (the host runner calls Document.EndCommand after each command it runs, so that panels listening to
// CommandEnded see it) and emptying a block definition.
using System;
using System.Linq;
using System.Windows.Forms;

namespace Autodesk.AutoCAD.ApplicationServices
{
    public partial class CommandEventArgs : EventArgs
    {
        public CommandEventArgs(string globalCommandName) { GlobalCommandName = globalCommandName; }
        public string GlobalCommandName { get; }
    }

    public partial class Document
    {
        /// <summary>Raises CommandEnded for the command just run.</summary>
        public void EndCommand(string globalCommandName) => CommandEnded?.Invoke(this, new CommandEventArgs(globalCommandName));
    }
}

namespace Autodesk.AutoCAD.Windows
{
    /// <summary>A palette: a tool window showing the panel added last; closing it only hides it.</summary>
    public partial class PaletteSet
    {
        readonly Form form;
        public PaletteSet(string name)
        {
            form = new Form { Text = name, Name = name, FormBorderStyle = FormBorderStyle.SizableToolWindow, ShowInTaskbar = false };
            form.FormClosing += (s, e) => { if (e.CloseReason == CloseReason.UserClosing) { e.Cancel = true; form.Hide(); } };
        }
        public void Add(string name, Control control)
        {
            foreach (Control c in form.Controls) c.Visible = false;
            control.Dock = DockStyle.Fill; form.Controls.Add(control);
        }
        public bool Visible { get => form.Visible; set { if (value) form.Show(); else form.Hide(); } }
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    public partial class BlockTableRecord
    {
        /// <summary>Erases every entity of the block (the definition stays).</summary>
        public void EmptyContents(bool erase)
        {
            AssertWriteEnabled();
            foreach (var i in Ids.ToList()) { var e = Db.Lookup(i.H); e.OpenAs(OpenMode.ForWrite); e.Erase(); }
            Ids.Clear();
        }
    }
}
