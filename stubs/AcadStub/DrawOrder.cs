// Stand-in for the host's draw order (Autodesk.AutoCAD.DatabaseServices): a block's entities draw in the order of its
// list of ids; the draw order table of a block moves ids to the front or the back of that list.
using System.Linq;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public partial class BlockTableRecord
    {
        /// <summary>The block's draw order table, made on first use.</summary>
        public ObjectId DrawOrderTableId
        {
            get
            {
                var t = Db.All<DrawOrderTable>().FirstOrDefault(d => d.OwnerId == ObjectId);
                if (t == null) { t = new DrawOrderTable(); Db.Add(t, ObjectId); Db.TransactionManager.TrackNew(t); }
                return t.ObjectId;
            }
        }
    }

    public partial class DrawOrderTable : DBObject
    {
        void Move(ObjectIdCollection ids, bool top)
        {
            AssertWriteEnabled();
            var owner = (BlockTableRecord)Db.Lookup(OwnerId.H); Db.TransactionManager.Track(owner);
            var moved = owner.Ids.Where(ids.Contains).ToList(); owner.Ids.RemoveAll(ids.Contains);
            owner.Ids.InsertRange(top ? owner.Ids.Count : 0, moved);
        }
        /// <summary>Draws the entities last (over the others).</summary>
        public void MoveToTop(ObjectIdCollection ids) => Move(ids, true);
        /// <summary>Draws the entities first (under the others).</summary>
        public void MoveToBottom(ObjectIdCollection ids) => Move(ids, false);
    }
}
