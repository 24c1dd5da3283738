/*
 * Draws one cross-section surface line at a station as a 3D polyline with an object data record,
 * and creates at most one sample line per station in the given sample line group. AddPnt collects
 * offset and elevation pairs. Build drains them, places each pair from the station vector that
 * CgPointBuilder stored, and returns early when no vector exists. The shared ProcessedStaList
 * stops a station from getting a second sample line and also signals when the last expected
 * station is reached.
 */
using Autodesk.AutoCAD.Geometry;
using Autodesk.Gis.Map.ObjectData;
using Legacy.Autocad.Lib;
using Legacy.WPF;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace LandXmlInEx.Builder
{
    public class CrossSectSurfBuilder : Builder<CrossSectSurfBuilder>
    {
        /// <summary>
        /// Pending pairs: X is the sideways offset, Y the elevation.
        /// </summary>
        readonly List<Point2d> pnts = new();
        /// <summary>
        /// Values are space-separated and read in pairs. Example: 0 10 5 10.2 gives (0, 10) and (5,
        /// 10.2). An odd count throws on the missing partner after the earlier pairs were added.
        /// Runs of spaces produce empty items, which fail to convert; the catch rethrows.
        /// </summary>
        public void AddPnt(object pntlist)
        {
            if (pntlist is not null)
            {
                var listValues = pntlist.ToString().Trim().Split(' ');

                try
                {
                    for (int i = 0; i < listValues.Count(); i += 2)
                    {
                        pnts.Add(new Point2d(Convert.ToDouble(listValues[i], CultureInfo.InvariantCulture), Convert.ToDouble(listValues[i + 1], CultureInfo.InvariantCulture)));
                    }
                }
                catch (Exception)
                {
                    throw;
                }

            }
        }

        public void Build(DBProvider provider
            , Table ODTable
            , double sta
            , int crossSectCount
            , string crossSectsName
            , string crossSectSurfName
            , string crossSectSurfDesc
            , Autodesk.AutoCAD.DatabaseServices.ObjectId sampleLineGroupId
            , string crossSectName)
        {
            // Taken and cleared first, so the early return discards the pairs.
            var pnts = this.pnts.ToList(); this.pnts.Clear();
            // The check and the lookup below use the same key, the station as given.
            if (!SingletonBase<Stack>.Instance.VectorsInSTA.ContainsKey(sta.ToString("F6")))
            {
                return;
            }
            Autodesk.Civil.ApplicationServices.CivilDocument doc = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument;
            
            // 左側の方向が逆のようだが、ここではそういう設定。

            Models.VectorOfPoint vop = SingletonBase<Stack>.Instance.VectorsInSTA[sta.ToString("F6")];
            // An empty name falls back to CrossSect, both for the layer and for the record.
            if (string.IsNullOrEmpty(crossSectsName))
            {
                crossSectsName = "CrossSect";
            }

            string layerName = $"{crossSectsName}_{crossSectSurfName}_{crossSectSurfDesc}";

            if (Autodesk.AutoCAD.DatabaseServices.ObjectId.Null == LayerUtil.Find(layerName, provider.Database, provider.Transaction))
            {
                LayerUtil.Create(layerName, -1, provider.Database, provider.Transaction);
            }

            var pointCollection = new Point3dCollection();

            pnts.ForEach(
                (a) =>
                {
                    // Every pair uses RightAngle, whatever the sign of its offset, and Y becomes
                    // the absolute Z.
                    var pos = vop.Position.Polar(a.X, vop.RightAngle);
                    pointCollection.Add(new Point3d(pos.X, pos.Y, a.Y));
                }
                );

            // With fewer than two pairs, no polyline, record or sample line is made.
            if (pointCollection.Count > 1)
            {
                using (var pl3 = new Autodesk.AutoCAD.DatabaseServices.Polyline3d(Autodesk.AutoCAD.DatabaseServices.Poly3dType.SimplePoly, pointCollection, false))
                {
                    pl3.Layer = layerName;
                    provider.BlockTableRecord.AppendEntity(pl3);
                    provider.Transaction.AddNewlyCreatedDBObject(pl3, true);

                    using (Records records = ODTable.GetObjectTableRecords(0
                        , pl3.Id, Autodesk.Gis.Map.Constants.OpenMode.OpenForWrite, true))
                    {
                        // Only the set name and the station are written to this record.
                        if (records.Count == 0)
                        {
                            using (Record record = Record.Create())
                            {
                                ODTable.InitRecord(record);
                                record[0].Assign(crossSectsName);
                                record[1].Assign(sta);
                                ODTable.AddRecord(record, pl3.Id);
                            }
                        }
                        else
                        {
                            using (Record record = records[0])
                            {
                                record[0].Assign(crossSectsName);
                                record[1].Assign(sta);
                                records.UpdateRecord(record);
                            }
                        }
                    }
                }

                // The sample line runs in plan from the first vertex to the last.
                Point2dCollection sampleLineCollection = new();
                sampleLineCollection.Add(pointCollection.First().Convert2d(new Autodesk.AutoCAD.Geometry.Plane()));
                sampleLineCollection.Add(pointCollection.Last().Convert2d(new Autodesk.AutoCAD.Geometry.Plane()));
                // A station already handled, within 1e-10, gets no second sample line.
                if (!SingletonBase<Stack>.Instance.ProcessedStaList.Any(s => Math.Abs(sta - s) < 1e-10))
                {
                    Autodesk.AutoCAD.DatabaseServices.ObjectId sampleLineId;
                    try
                    {
                        // If creation fails, Build returns without recording the station, so a
                        // later call may try again.
                        sampleLineId = Autodesk.Civil.DatabaseServices.SampleLine.Create(crossSectName, sampleLineGroupId, sampleLineCollection);
                    }
                    catch (Exception)
                    {
                        return;
                    }

                    using (var sampleline = provider.Transaction.GetObject(sampleLineId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite) as Autodesk.Civil.DatabaseServices.SampleLine)
                    {
                        // The first sample line style in the document is used.
                        sampleline.StyleId = doc.Styles.SampleLineStyles[0];
                        // LockToStation is turned off so Station can be set. The saved value is
                        // restored on the failure path as well.
                        var wasLocked = sampleline.LockToStation;
                        sampleline.LockToStation = false;
                        try
                        {
                            // At the last expected station (processed count equal to
                            // crossSectCount - 1) the station is not reassigned. The lock is
                            // restored there only if the sample line's station is below sta.
                            if (SingletonBase<Stack>.Instance.ProcessedStaList.Count() == crossSectCount - 1)
                            {
                                if (sampleline.Station < sta)
                                {
                                    sampleline.LockToStation = wasLocked;
                                }
                            }
                            else
                            {
                                // Setting the station to 1.0 and back forces a display refresh; the
                                // final value is sta.
                                sampleline.Station = sta;//ここで表示が更新される
                                sampleline.Station = 1.0;
                                sampleline.Station = sta;
                                sampleline.LockToStation = wasLocked;
                            }
                        }
                        catch (Exception)
                        {
                            sampleline.LockToStation = wasLocked;
                        }

                    }
                    // Recorded only after a sample line was created.
                    SingletonBase<Stack>.Instance.ProcessedStaList.Add(sta);
                }
            }
        }
    }
}
