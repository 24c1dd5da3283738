using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.DatabaseServices;

namespace Legacy.Autocad.Lib
{
    /// <summary>
    /// Finds and makes layers in a database's layer table.
    /// </summary>
    public static class LayerUtil
    {
        /// <summary>
        /// The layer's id, or ObjectId.Null when the drawing has no layer of that name.
        /// </summary>
        public static ObjectId Find(string name, Database db, Transaction tr)
        {
            var lt = (LayerTable)tr.GetObject(db.LayerTableId, OpenMode.ForRead);
            return lt.Has(name) ? lt[name] : ObjectId.Null;
        }

        /// <summary>
        /// Adds a layer; a negative color keeps the default layer color.
        /// </summary>
        public static ObjectId Create(string name, int color, Database db, Transaction tr)
        {
            var lt = (LayerTable)tr.GetObject(db.LayerTableId, OpenMode.ForWrite);
            var layer = new LayerTableRecord { Name = name };
            if (color >= 0)
            {
                layer.Color = Color.FromColorIndex(ColorMethod.ByAci, (short)color);
            }
            var id = lt.Add(layer);
            tr.AddNewlyCreatedDBObject(layer, true);
            return id;
        }
    }
}
