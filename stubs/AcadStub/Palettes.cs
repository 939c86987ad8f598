// Stand-in for the host's palette sets (Autodesk.AutoCAD.Windows): a palette set is a modeless window holding its
// palettes' controls, so the runner's set / click lines reach them while it is visible.
using System;
using System.Windows.Forms;

namespace Autodesk.AutoCAD.Windows
{
    public partial class Palette { internal Palette(string name) { Name = name; } public string Name { get; } }

    public partial class PaletteSet : IDisposable
    {
        readonly Form form;
        public PaletteSet(string name) : this(name, Guid.Empty) { }
        public PaletteSet(string name, Guid id) { form = new Form { Text = name, Name = name, ShowInTaskbar = false }; }
        public Palette Add(string name, Control control) { control.Dock = DockStyle.Fill; form.Controls.Add(control); return new Palette(name); }
        public bool Visible { get => form.Visible; set { if (value) form.Show(); else form.Hide(); } }
        public System.Drawing.Size Size { get => form.Size; set => form.Size = value; }
        public void Dispose() => form.Dispose();
    }
}
