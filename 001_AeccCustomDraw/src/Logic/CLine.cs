/*
 * Draws one straight segment into a WorldDraw context. Create builds a temporary Line between the
 * two stored points, styles it from the public fields, draws it and disposes it. The fields must
 * be set before Create is called, and each call builds a new Line.
 */
using System;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;

namespace AeccCustomDraw.Logic
{
    public class CLine
    {
        public Point3d m_acgePos1;
        public Point3d m_acgePos2;

        public double LineStyle;
        public string LayerName;
        public ushort Color;

        public BlockTableRecord BlockTableRecord;

        public CLine(Point3d beginpos, Point3d endpos)
        {
            m_acgePos1 = beginpos;
            m_acgePos2 = endpos;

            LineStyle = 0;
            Color = 0;
            LayerName = "";
        }

        ~CLine()
        {
        }

        public void Create(WorldDraw wd)
        {
            Database db = HostApplicationServices.WorkingDatabase;

            Line line = new Line(m_acgePos1, m_acgePos2);
    
            // Color 0 leaves the line's default color and also skips the linetype step, so
            // LineStyle takes effect only together with a nonzero color index.
            if (Color != 0)
            {
                line.ColorIndex = Color;

                string linestyle = string.Empty;

                // LineStyle 1 selects DASHED and 2 selects DASHED2. Any other value, such as 0 or
                // 1.5, leaves the linetype unchanged.
                switch (LineStyle)
                {
                    case 1:
                        linestyle = "DASHED";
                        break;
                    case 2:
                        linestyle = "DASHED2";
                        break;
                    default:
                        linestyle = "";
                        break;
                }

                if (!String.IsNullOrEmpty(linestyle))
                {
                    // The pattern is loaded from acadiso.lin into the working database on its first
                    // use (a later load finds it there already) and assigned to this line.
                    try { db.LoadLineTypeFile(linestyle, "acadiso.lin"); }
                    catch (Autodesk.AutoCAD.Runtime.Exception ex) when (ex.ErrorStatus == ErrorStatus.DuplicateRecordName) { }
                    line.Linetype = linestyle;
                }
            }

            if (!String.IsNullOrEmpty(LayerName))
            {
                line.Layer = LayerName;
            }

            // The Line is not added to the database here, so it is disposed as soon as it has been
            // drawn.
            wd.Geometry.Draw(line);
            line.Dispose();
        }

    }
}
