using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace AeccCustomDraw.Common
{
    public partial class CADCommon
    {
        /// <summary>
        /// Extents of a one-line text of the given height in the drawing's Standard style, from its
        /// insertion point: full-width characters take a square of the height, the others half of
        /// it, both stretched by the style's width factor.
        /// </summary>
        public static Extents2d FromAcDbTextStyleAndExtents(string text, double height)
        {
            double xscale = 1.0;
            Database db = HostApplicationServices.WorkingDatabase;
            if (db != null)
            {
                using (Transaction tr = db.TransactionManager.StartTransaction())
                {
                    TextStyleTable table = (TextStyleTable)tr.GetObject(db.TextStyleTableId, OpenMode.ForRead);
                    if (table.Has(StyleNameStandard))
                    {
                        xscale = ((TextStyleTableRecord)tr.GetObject(table[StyleNameStandard], OpenMode.ForRead)).XScale;
                    }
                }
            }
            double width = 0;
            foreach (char c in text)
            {
                width += (c < 0x80 || (c >= 0xFF61 && c <= 0xFF9F) ? 0.5 : 1.0) * height * xscale;
            }
            return new Extents2d(new Point2d(0, 0), new Point2d(width, height));
        }
    }
}
