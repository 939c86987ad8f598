// Stand-in for the host's runtime (Autodesk.AutoCAD.Runtime): command registration attributes and errors.
using System;

namespace Autodesk.AutoCAD.Runtime
{
    [Flags] public enum CommandFlags { Modal = 0, Transparent = 1, UsePickSet = 2, Redraw = 4, NoPaperSpace = 8, NoTileMode = 0x20, Session = 0x200000 }

    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public partial class CommandMethodAttribute : Attribute
    {
        public CommandMethodAttribute(string globalName) { GlobalName = globalName; }
        public CommandMethodAttribute(string globalName, CommandFlags flags) { GlobalName = globalName; Flags = flags; }
        public CommandMethodAttribute(string groupName, string globalName, CommandFlags flags) { GroupName = groupName; GlobalName = globalName; Flags = flags; }
        /// <summary>
        /// The localized name id is dropped in this stub; AutoCAD's attribute keeps it as
        /// LocalizedNameId.
        /// </summary>
        public CommandMethodAttribute(string groupName, string globalName, string localizedNameId, CommandFlags flags) : this(groupName, globalName, flags) { }
        public string GroupName { get; }
        public string GlobalName { get; }
        public CommandFlags Flags { get; }
    }

    public interface IExtensionApplication { void Initialize(); void Terminate(); }

    [AttributeUsage(AttributeTargets.Assembly, AllowMultiple = true)]
    public partial class ExtensionApplicationAttribute : Attribute { public ExtensionApplicationAttribute(Type t) { Type = t; } public Type Type { get; } }
    [AttributeUsage(AttributeTargets.Assembly, AllowMultiple = true)]
    public partial class CommandClassAttribute : Attribute { public CommandClassAttribute(Type t) { } }

    public enum ErrorStatus { OK = 0, NotApplicable, InvalidInput, NullObjectId, WasErased, NotOpenForWrite, KeyNotFound, DuplicateKey, InvalidIndex, UserBreak }

    public partial class Exception : System.Exception
    {
        public Exception(ErrorStatus s) : base(s.ToString()) { ErrorStatus = s; }
        public Exception(ErrorStatus s, string m) : base(m) { ErrorStatus = s; }
        public ErrorStatus ErrorStatus { get; }
    }

    public partial class RXObject : IDisposable
    {
        public bool IsDisposed { get; private set; }
        /// <summary>
        /// Dispose only sets IsDisposed in this stub; AutoCAD's wrapper also releases the native
        /// object behind it.
        /// </summary>
        public void Dispose() { IsDisposed = true; }
        public static RXClass GetClass(Type t) => RXClass.Of(t);
    }

    public partial class RXClass
    {
        public Type Type { get; private set; }
        public string Name { get; private set; }
        public string DxfName { get; private set; }
        public static RXClass Of(Type t) => new RXClass { Type = t, Name = ((RxNameAttribute)Attribute.GetCustomAttribute(t, typeof(RxNameAttribute)))?.Name ?? (t.Namespace == "Autodesk.Civil.DatabaseServices" ? "AeccDb" : "AcDb") + (t.Name.StartsWith("DB") ? t.Name.Substring(2) : t.Name), DxfName = DxfNameOf(t) };
        public static RXClass GetClass(Type t) => Of(t);
        public bool IsDerivedFrom(RXClass other) => other.Type.IsAssignableFrom(Type);
        static string DxfNameOf(Type t)
        {
            var a = (DxfNameAttribute)Attribute.GetCustomAttribute(t, typeof(DxfNameAttribute));
            return a != null ? a.Name : t.Name.ToUpperInvariant();
        }
        public override bool Equals(object o) => o is RXClass c && c.Type == Type;
        public override int GetHashCode() => Type.GetHashCode();
        public static bool operator ==(RXClass a, RXClass b) => Equals(a, b);
        public static bool operator !=(RXClass a, RXClass b) => !Equals(a, b);
    }

    /// <summary>The DXF name a stand-in class answers to in selection filters (default: the class name in capitals).</summary>
    [AttributeUsage(AttributeTargets.Class)]
    public partial class DxfNameAttribute : Attribute { public DxfNameAttribute(string n) { Name = n; } public string Name { get; } }
}
