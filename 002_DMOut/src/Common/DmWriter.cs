using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace DMOut.Common
{
    /// <summary>
    /// Writes a DM file (数値地形図データ). The record layout, which 006_dmld's reader follows too:
    /// Shift_JIS, every record 80 bytes padded with spaces, CRLF. Columns are 1-based byte positions;
    /// numbers are right-aligned integers; coordinates are millimetres relative to the base point
    /// (FrameOrg), survey X = north (drawing Y - Ycor), survey Y = east (drawing X - Xcor).
    ///   H1 header    1-2 "H1", 3-22 data name, 23-30 date yyyyMMdd, 31-34 version, 35-40 map sheet count
    ///   M  sheet     1-2 "M ", 3-10 sheet code, 11-30 sheet name, 31-40 min X, 41-50 min Y, 51-60 max X, 61-70 max Y
    ///   E1..E7       1-2 type (E1 area, E2 line, E3 circle, E4 arc, E5 point, E7 annotation),
    ///   element      3-6 layer code, 7-10 classification code, 11-12 figure type, 13 dimension ("2"/"3"),
    ///                14-19 point count, 20-25 coordinate record count, 26-35 elevation (2D, mm),
    ///                36-45 parameter (E3 radius mm, E5/E7 angle in 0.1°), 46-80 annotation text (E7)
    ///   coordinates  follow their element: 2D records hold up to 4 points X(10) Y(10),
    ///                3D records up to 2 points X(10) Y(10) Z(10). E1 repeats its first point last.
    ///                E3: the centre; E4: start, middle and end point of the arc; E5/E7: the position.
    /// </summary>
    public static class DmWriter
    {
        public const int RecordLength = 80;
        private static readonly Encoding Sjis = Encoding.GetEncoding("shift_jis");

        /// <summary>Writes the entities of model space; returns the number of elements written (0: no file).</summary>
        public static int Write(Database db, string path, double baseX, double baseY)
        {
            var records = new List<string>();
            double minX = double.MaxValue, minY = double.MaxValue, maxX = double.MinValue, maxY = double.MinValue;
            int count = 0;
            using (var tr = db.TransactionManager.StartTransaction())
            {
                var ms = (BlockTableRecord)tr.GetObject(((BlockTable)tr.GetObject(db.BlockTableId, OpenMode.ForRead))[BlockTableRecord.ModelSpace], OpenMode.ForRead);
                foreach (ObjectId id in ms)
                {
                    var ent = tr.GetObject(id, OpenMode.ForRead) as Entity;
                    var el = Element(ent, tr);
                    if (el == null) continue;
                    var pts = el.Points.Select(p => new Point3d(p.Y - baseY, p.X - baseX, p.Z)).ToList();
                    foreach (var p in pts)
                    {
                        minX = Math.Min(minX, p.X); minY = Math.Min(minY, p.Y);
                        maxX = Math.Max(maxX, p.X); maxY = Math.Max(maxY, p.Y);
                    }
                    int perRecord = el.Is3D ? 2 : 4;
                    int recs = (pts.Count + perRecord - 1) / perRecord;
                    records.Add(Pad(el.Type + LayerCode(ent.Layer) + "0000" + "00" + (el.Is3D ? "3" : "2")
                        + Num(pts.Count, 6) + Num(recs, 6) + Num(el.Elevation, 10) + Num(el.Parameter, 10) + el.Text));
                    for (int r = 0; r < recs; r++)
                        records.Add(Pad(string.Concat(pts.Skip(r * perRecord).Take(perRecord).Select(p =>
                            Mm(p.X) + Mm(p.Y) + (el.Is3D ? Mm(p.Z) : "")))));
                    count++;
                }
                tr.Commit();
            }
            if (count == 0) return 0;
            var head = new List<string>
            {
                Pad("H1" + Fit(Path.GetFileNameWithoutExtension(path), 20) + DateTime.Today.ToString("yyyyMMdd") + "1.0 " + Num(1, 6)),
                Pad("M " + Fit("00000000", 8) + Fit(Path.GetFileNameWithoutExtension(db.Filename), 20) + Mm(minX) + Mm(minY) + Mm(maxX) + Mm(maxY)),
            };
            File.WriteAllText(path, string.Join("\r\n", head.Concat(records)) + "\r\n", Sjis);
            return count;
        }

        private class Elem
        {
            public string Type;
            public bool Is3D;
            public List<Point3d> Points = new List<Point3d>();
            public double Elevation;
            public double Parameter;
            public string Text = "";
        }

        private static Elem Element(Entity ent, Transaction tr)
        {
            switch (ent)
            {
                case Line l:
                    return new Elem { Type = "E2", Is3D = l.StartPoint.Z != l.EndPoint.Z, Points = { l.StartPoint, l.EndPoint }, Elevation = l.StartPoint.Z * 1000 };
                case Polyline pl:
                    var poly = new Elem { Type = pl.Closed ? "E1" : "E2", Elevation = pl.Elevation * 1000 };
                    for (int i = 0; i < pl.NumberOfVertices; i++) poly.Points.Add(pl.GetPoint3dAt(i));
                    if (pl.Closed && poly.Points.Count > 0) poly.Points.Add(poly.Points[0]);
                    return poly.Points.Count > 1 ? poly : null;
                case Polyline3d p3:
                    var poly3d = new Elem { Type = p3.Closed ? "E1" : "E2", Is3D = true };
                    foreach (ObjectId vid in p3) poly3d.Points.Add(((PolylineVertex3d)tr.GetObject(vid, OpenMode.ForRead)).Position);
                    if (p3.Closed && poly3d.Points.Count > 0) poly3d.Points.Add(poly3d.Points[0]);
                    return poly3d.Points.Count > 1 ? poly3d : null;
                case Circle c:
                    return new Elem { Type = "E3", Points = { c.Center }, Elevation = c.Center.Z * 1000, Parameter = c.Radius * 1000 };
                case Arc a:
                    var mid = a.StartAngle + a.TotalAngle / 2;
                    return new Elem { Type = "E4", Elevation = a.Center.Z * 1000, Points = { a.StartPoint,
                        new Point3d(a.Center.X + a.Radius * Math.Cos(mid), a.Center.Y + a.Radius * Math.Sin(mid), a.Center.Z), a.EndPoint } };
                case DBPoint p:
                    return new Elem { Type = "E5", Points = { p.Position }, Elevation = p.Position.Z * 1000 };
                case DBText t:
                    return new Elem { Type = "E7", Points = { t.Position }, Elevation = t.Position.Z * 1000, Parameter = t.Rotation * 1800 / Math.PI, Text = t.TextString };
                default:
                    return null;
            }
        }

        /// <summary>A layer named by a DM layer code (four digits) keeps it; other layers get 0000.</summary>
        private static string LayerCode(string layer)
        {
            var m = Regex.Match(layer ?? "", @"^\d{4}");
            return m.Success ? m.Value : "0000";
        }

        private static string Num(double v, int width) => Math.Round(v).ToString("0").PadLeft(width).Substring(0, width);
        private static string Mm(double metres) => Num(metres * 1000, 10);

        /// <summary>Cuts or pads a text to a width in Shift_JIS bytes.</summary>
        private static string Fit(string s, int bytes)
        {
            s = s ?? "";
            while (Sjis.GetByteCount(s) > bytes) s = s.Substring(0, s.Length - 1);
            return s + new string(' ', bytes - Sjis.GetByteCount(s));
        }

        private static string Pad(string record) => Fit(record, RecordLength);
    }
}
