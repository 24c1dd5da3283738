/*
 * Collects station values as named entries and, on Build, places a Civil 3D COGO point at each
 * station on an alignment found by name. AddSta builds and numbers the names; Build drains that
 * list, so entries added before one Build call are used by that call only. For each station, Build
 * also stores the plan position and the left and right normal angles in the shared Stack
 * singleton, keyed by the station with six decimals. The cross-section builders look stations up
 * by that same key, so this Build must run for a station before they can draw there.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Legacy.Autocad.Lib;
using Legacy.WPF;
using LandXmlInEx.Models;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace LandXmlInEx.Builder
{
    public class CgPointBuilder : Builder<CgPointBuilder>
    {
        /// <summary>
        /// Picks the name suffix in AddSta: _wl when true, _cl otherwise.
        /// </summary>
        public bool isFormation { get; set; }
        /// <summary>
        /// Pending (point name, station) pairs in the order added; Build copies and clears it.
        /// </summary>
        readonly List<KeyValuePair<string, double>> stas = new();
        public void AddSta(object sta)
        {
            if (sta is null)
            {
                return;
            }

            // The two branches differ only in the suffix and number repeated stations the same
            // way.
            if (!isFormation)
            {
                string ptName = "sta" + getValue(sta) + "_cl";
                double station = Convert.ToDouble(getValue(sta), CultureInfo.InvariantCulture);
                // Counts earlier entries within 1e-5 of this station, whatever their suffix.
                // Example: adding a station whose text is 100 three times gives sta100_cl,
                // sta100_cl(2), sta100_cl(3).
                int cnt = stas.Count(ano => Math.Abs(ano.Value - station) < 1e-5);
                if (cnt > 0)
                {
                    ptName += $"({cnt + 1})";
                }

                stas.Add(new KeyValuePair<string, double>(ptName, station));
            }
            else
            {
                string ptName = "sta" + getValue(sta) + "_wl";
                double station = Convert.ToDouble(getValue(sta), CultureInfo.InvariantCulture);
                int cnt = stas.Count(ano => Math.Abs(ano.Value - station) < 1e-5);
                if (cnt > 0)
                {
                    ptName += $"({cnt + 1})";
                }

                stas.Add(new KeyValuePair<string, double>(ptName, station));
            }
        }

        public void Build(DBProvider provider, object alignmentName, object crossSectsName)
        {
            // The list is taken and cleared before the null check, so a null alignmentName, or a
            // name no alignment has, still discards the stations.
            var stas = this.stas.ToList(); this.stas.Clear();
            if (alignmentName is null)
            {
                return;
            }
            foreach (ObjectId oid in provider.BlockTableRecord)
            {
                using (DBObject dbObject = provider.Transaction.GetObject(oid, OpenMode.ForRead))
                {
                    if (dbObject is Alignment)
                    {
                        Alignment alignment = dbObject as Alignment;
                        // The name match ignores case. Every alignment with a matching name gets
                        // the points, so two matches would place each station twice.
                        if (string.Compare(alignment.Name, getValue(alignmentName), true) == 0)
                        {
                            CivilDocument doc = CivilApplication.ActiveDocument;

                            CogoPointCollection points = doc.CogoPoints;
                            PointGroupCollection pointGroups = doc.PointGroups;
                            foreach (KeyValuePair<string, double> kv in stas)
                            {
                                // Any exception is swallowed, so a station that fails is skipped
                                // without a message and the loop moves on.
                                try
                                {
                                    Point3d pntPos = Point3d.Origin;
                                    double delta = kv.Value - alignment.StartingStation;
                                    // Stations at or past the end, within 1e-5, snap to the end
                                    // point. Example: starting station 0, length 200, station 200
                                    // gives delta 200, which exceeds 199.99999, so EndPoint is
                                    // used.
                                    if (delta > alignment.Length - 1e-5)
                                    {
                                        pntPos = alignment.EndPoint;
                                    }
                                    else
                                    {
                                        pntPos = alignment.GetPointAtDist(delta);
                                    }

                                    // The tangent is sampled at a distance clamped into [1e-5,
                                    // Length - 1e-5], so a station at either end still gets a
                                    // direction taken from inside the alignment.
                                    double tangentDist = delta;
                                    if (tangentDist <= 0)
                                    {
                                        tangentDist = 1e-5;
                                    }
                                    if (tangentDist > alignment.Length - 1e-5)
                                    {
                                        tangentDist = alignment.Length - 1e-5;
                                    }

                                    Vector3d vec = alignment.GetFirstDerivative(alignment.GetPointAtDist(tangentDist));
                                    // Only the first vector stored for a key is kept. The key is
                                    // the station formatted F6 in the current culture, and the
                                    // readers must format it the same way. Left and right are the
                                    // tangent's angle in the XY plane plus and minus a quarter
                                    // turn.
                                    if (!SingletonBase<Stack>.Instance.VectorsInSTA.ContainsKey(kv.Value.ToString("F6")))
                                    {
                                        SingletonBase<Stack>.Instance.VectorsInSTA.Add(kv.Value.ToString("F6"), new VectorOfPoint()
                                        {
                                            Position = pntPos,
                                            LeftAngle = vec.AngleOnPlane(new Plane(Point3d.Origin, Vector3d.ZAxis)) + Math.PI / 2,
                                            RightAngle = vec.AngleOnPlane(new Plane(Point3d.Origin, Vector3d.ZAxis)) - Math.PI / 2
                                        });
                                    }

                                    ObjectId id = points.Add(pntPos, false);
                                    using (var p = provider.Transaction.GetObject(id, OpenMode.ForWrite) as CogoPoint)
                                    {
                                        // The unique name is also used as the raw description.
                                        string ptName = SingletonBase<Stack>.Instance.GetUniquePointName(kv.Key);
                                        p.PointName = ptName;
                                        p.RawDescription = ptName;
                                        p.Elevation = double.NaN;
                                        // One point group per station key. It is created on first
                                        // use and kept in CreatedPointGroups, so later points at
                                        // that station join the same group.
                                        string ptGroupName = kv.Value.ToString("F6");
                                        if (!SingletonBase<Stack>.Instance.CreatedPointGroups.ContainsKey(ptGroupName))
                                        {
                                            SingletonBase<Stack>.Instance.CreatedPointGroups.Add(ptGroupName, pointGroups.Add(SingletonBase<Stack>.Instance.GetUniquePointGroupName(ptGroupName)));
                                        }

                                        ObjectId pgId = SingletonBase<Stack>.Instance.CreatedPointGroups[ptGroupName];

                                        //PointGroup.Update変わらないため、内部で持つ。
                                        SingletonBase<Stack>.Instance.AddGroupPoint(pgId, p.PointNumber);
                                    }

                                }
                                catch (Exception)
                                {
                                }
                            }
                        }
                    }
                }
            }
        }
    }
}
