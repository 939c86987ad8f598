// Stand-in: a raster image definition read from a hand-written drawing file without an owner goes into the
// named objects dictionary's ACAD_IMAGE_DICT (keyed by its file name), where the host keeps image definitions.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public partial class DBDictionary
    {
        /// <summary>An entry put in while a drawing is read (nothing is open then).</summary>
        internal void Put(string key, ObjectId id) { Keys.Add(key); Values.Add(id); }
    }

    public partial class RasterImageDef
    {
        internal protected override void OnLoaded()
        {
            if (!OwnerId.IsNull) return;
            var nod = (DBDictionary)Db.Lookup(Db.NamedObjectsDictionaryId.H);
            if (!nod.Contains("ACAD_IMAGE_DICT")) { var d = new DBDictionary(); Db.Add(d, nod.ObjectId); nod.Put("ACAD_IMAGE_DICT", d.ObjectId); }
            var dic = (DBDictionary)Db.Lookup(nod.GetAt("ACAD_IMAGE_DICT").H);
            dic.Put(System.IO.Path.GetFileNameWithoutExtension(SourceFileName), ObjectId);
            OwnerId = dic.ObjectId;
        }
    }
}
