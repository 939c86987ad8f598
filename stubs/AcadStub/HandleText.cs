// Stand-in (host drawing): the text form of a handle, so XData items holding one (code 1005, e.g. the links that
// object-data labels keep to their objects) are saved in the drawing text format.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public partial struct Handle
    {
        internal string ToText() => ToString();
    }
}
