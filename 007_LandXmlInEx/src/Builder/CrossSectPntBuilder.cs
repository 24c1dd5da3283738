/*
 * Turns the cross-section points of one station into a 3D polyline with an object data record, and
 * queues each point's position, unique name and elevation in the shared Stack singleton. AddPnt
 * collects raw point parameters. Build drains them and places each one from the position and
 * normal angles that CgPointBuilder stored under the station key; if that key is missing, nothing
 * is drawn. Offset-elevation points are placed sideways and can add a profile elevation, and other
 * formats read a slope percentage and a signed distance. Every point is also added to the shared
 * left or right point list.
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
    /// <summary>
    /// One raw point: its format text, a code, a space-separated pair of numbers, and the source
    /// line used in messages.
    /// </summary>
    public struct CrossSectPntParam
    {
        public string DataFormat;
        public string Code;

        public string Value;
        public int LineNumber;

        /// <summary>
        /// The first number in Value. Example: Value -3.5 12.0 gives Param1 -3.5 and Param2 12.0.
        /// Any failure, a null Value included, becomes a generic exception with the Japanese
        /// message.
        /// </summary>
        public double Param1
        {
            get
            {
                try
                {
                    return Convert.ToDouble(Value.Split(' ')[0], CultureInfo.InvariantCulture);
                }
                catch (Exception)
                {
                    throw new Exception("CrossSectPnt要素の値に問題があります。");
                }
            }
        }

        /// <summary>
        /// The second number. A Value that holds only one number fails here with the same message.
        /// </summary>
        public double Param2
        {
            get
            {
                try
                {
                    return Convert.ToDouble(Value.Split(' ')[1], CultureInfo.InvariantCulture);
                }
                catch (Exception)
                {
                    throw new Exception("CrossSectPnt要素の値に問題があります。");
                }
            }
        }

    }
    public class CrossSectPntBuilder : Builder<CrossSectPntBuilder>
    {
        /// <summary>
        /// Pending points in input order. That order carries into the polyline vertices, the shared
        /// lists and the joined codes.
        /// </summary>
        readonly List<CrossSectPntParam> Items = new();
        public void AddPnt(string dataFormat, string code, string value, int lineNumber)
        {
            Items.Add(new CrossSectPntParam()
            {
                DataFormat = dataFormat,
                Code = code,
                Value = value,
                LineNumber = lineNumber
            });
        }
        /// <summary>
        /// crossSectsName, designCrossSectSurfName and desc build the point names and the layer
        /// name. side, material and typicalThickness go only into the object data record.
        /// </summary>
        public void Build(DBProvider provider, Table ODTable
            , double sta
            , string crossSectsName
            , string designCrossSectSurfName
            , string desc
            , string side
            , string material
            , string typicalThickness
            , string closedArea
            , object heightType
            , Autodesk.AutoCAD.DatabaseServices.ObjectId profileId
            , Autodesk.AutoCAD.DatabaseServices.ObjectId sampleLineGroupId)
        {
            // The items are taken and cleared before any check, so every early return discards
            // them.
            var Items = this.Items.ToList(); this.Items.Clear();
            _ = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument.CogoPoints;

            // A single point is reported with its source line and dropped. An empty list passes
            // this check, but nothing is drawn and no record is written.
            if (Items.Count == 1)
            {
                Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(
                    string.Format("\nLandXML Line:{0}　横断形状が一つしかありません。無視します。", Items.First().LineNumber));
                return;
            }

            string strCode = "";

            // An empty name falls back to CrossSect, both for the point names and for the layer.
            if (string.IsNullOrEmpty(crossSectsName))
            {
                crossSectsName = "CrossSect";
            }
            // Without a stored vector for this station nothing is drawn or queued. The key must be
            // formatted F6 exactly as CgPointBuilder formatted it.
            if (SingletonBase<Stack>.Instance.VectorsInSTA.ContainsKey(sta.ToString("F6")))
            {
                Models.VectorOfPoint vop = SingletonBase<Stack>.Instance.VectorsInSTA[sta.ToString("F6")];
                var pointCollection = new Point3dCollection();
                Items.ForEach(a =>
                {
                    Point3d pos = new();
                    double elevation = 0;
                    // An empty format counts as offset-elevation, and the comparison ignores case.
                    if (string.IsNullOrEmpty(a.DataFormat) || string.Compare(a.DataFormat, "Offset Elevation", true) == 0)
                    {
                        pos = vop.Position.Polar(a.Param1, vop.RightAngle);

                        var eleValue = 0.0;
                        // The profile elevation is added only when heightType reads fhOffset and a
                        // profile id is given; otherwise Param2 is used as the absolute elevation.
                        if (heightType is not null && getValue(heightType) == "fhOffset" && !profileId.IsNull)
                        {
                            // プロファイルから縦断高さを得ないといけない。
                            using (var profile = provider.Transaction.GetObject(profileId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead) as Autodesk.Civil.DatabaseServices.Profile)
                            {
                                // Stations outside the profile take its start or end elevation.
                                // Example: a profile running from 0 to 500 and sta 620 uses the
                                // elevation at 500.
                                if (sta <= profile.StartingStation)
                                {
                                    eleValue = profile.ElevationAt(profile.StartingStation);
                                }
                                else if (profile.EndingStation <= sta)
                                {
                                    eleValue = profile.ElevationAt(profile.EndingStation);
                                }
                                else
                                {
                                    eleValue = profile.ElevationAt(sta);
                                }
                            }
                        }

                        // Example: Param2 of 1.2 over a profile elevation of 35.0 gives Z 36.2.
                        var pnt = new Point3d(pos.X, pos.Y, a.Param2 + eleValue);
                        pointCollection.Add(pnt);
                        // The offset's sign picks the side: negative goes to LeftPnt, zero or
                        // positive to RightPnt.
                        if (a.Param1 < 0)
                        {
                            SingletonBase<Stack>.Instance.LeftPnt.Add(pnt.Convert2d(new Autodesk.AutoCAD.Geometry.Plane()));
                        }
                        else
                        {
                            SingletonBase<Stack>.Instance.RightPnt.Add(pnt.Convert2d(new Autodesk.AutoCAD.Geometry.Plane()));
                        }
                        // The stored elevation is the point's Z, with any profile elevation added.
                        elevation = pnt.Z;
                    }
                    else
                    {
                        // A negative Param2 takes the left angle, zero or positive the right one.
                        double angle = a.Param2 < 0 ? vop.LeftAngle : vop.RightAngle;
                        // Param1 is a percentage, so a Param1 of 2 gives a gradient of 0.02.
                        double slope = Math.Abs(a.Param1) / 100;
                        // Taking the absolute value and then negating keeps Param1's sign, so -2.5
                        // gives a slope of -0.025.
                        if (a.Param1 < 0)
                        {
                            slope *= -1;
                        }

                        // The side is in the angle, so the distance along it is unsigned.
                        pos = vop.Position.Polar(Math.Abs(a.Param2), angle, slope);
                        pointCollection.Add(pos);
                        // Left or right follows the side chosen from Param2.
                        if (a.Param2 < 0)
                        {
                            SingletonBase<Stack>.Instance.LeftPnt.Add(pos.Convert2d(new Autodesk.AutoCAD.Geometry.Plane()));
                        }
                        else
                        {
                            SingletonBase<Stack>.Instance.RightPnt.Add(pos.Convert2d(new Autodesk.AutoCAD.Geometry.Plane()));
                        }
                        // In this branch the elevation is the Z that Polar produced; no profile
                        // elevation is added.
                        elevation = pos.Z;
                    }

                    strCode += a.Code + "_";

                    // Example: set CrossSect, station 100, surface S, description D and code A1
                    // give CrossSect_100.000000_S_D_A1 before GetUniquePointName makes it unique.
                    string ptName = string.Format("{0}_{1:F6}_{2}_{3}_{4}", $"{crossSectsName}", sta, designCrossSectSurfName, desc, a.Code);
                    // The three lists grow together, one entry per point, so the same index refers
                    // to the same point in each. In the offset branch the location is pos, not
                    // pnt, and the elevation list carries the Z.
                    SingletonBase<Stack>.Instance.CgPoint_Locations.Add(pos);
                    SingletonBase<Stack>.Instance.CgPoint_Names.Add(SingletonBase<Stack>.Instance.GetUniquePointName(ptName));
                    SingletonBase<Stack>.Instance.CgPoint_Elevations.Add(elevation);
                }
                );
                

                if (pointCollection.Count > 1)
                {
                    // The layer name joins the set name, surface name and description. The layer
                    // is created once, when LayerUtil.Find returns Null.
                    string layerName = $"{crossSectsName}_{designCrossSectSurfName}_{desc}";

                    if (Autodesk.AutoCAD.DatabaseServices.ObjectId.Null == LayerUtil.Find(layerName, provider.Database, provider.Transaction))
                    {
                        LayerUtil.Create(layerName, -1, provider.Database, provider.Transaction);
                    }

                    // The polyline is open (closed is false). It is appended to the provider's
                    // block table record and registered with its transaction.
                    using (var pl3 = new Autodesk.AutoCAD.DatabaseServices.Polyline3d(Autodesk.AutoCAD.DatabaseServices.Poly3dType.SimplePoly, pointCollection, false))
                    {
                        pl3.Layer = layerName;
                        provider.BlockTableRecord.AppendEntity(pl3);
                        provider.Transaction.AddNewlyCreatedDBObject(pl3, true);

                        // Fields 0 to 5 receive the set name, station, side, material, thickness
                        // and the comma-joined codes.
                        using (Records records = ODTable.GetObjectTableRecords(0
                            , pl3.Id, Autodesk.Gis.Map.Constants.OpenMode.OpenForWrite, true))
                        {
                            if (records.Count == 0)
                            {
                                using (Record record = Record.Create())
                                {
                                    try
                                    {
                                        ODTable.InitRecord(record);
                                        record[0].Assign(crossSectsName);
                                        record[1].Assign(sta);
                                        // An empty side, material or thickness leaves that field
                                        // at the value InitRecord gave it.
                                        if (!string.IsNullOrEmpty(side))
                                        {
                                            record[2].Assign(side);
                                        }
                                        if (!string.IsNullOrEmpty(material))
                                        {
                                            record[3].Assign(material);
                                        }
                                        if (!string.IsNullOrEmpty(typicalThickness))
                                        {
                                            // Thickness text that is not a number throws. The
                                            // catch rethrows it, so the exception leaves Build
                                            // after the polyline has already been added.
                                            record[4].Assign(Convert.ToDouble(typicalThickness, CultureInfo.InvariantCulture));
                                        }
                                        // Example: codes A, B and C are stored as A,B,C.
                                        record[5].Assign(string.Join(",", Items.Select(a => a.Code)));
                                        ODTable.AddRecord(record, pl3.Id);
                                    }
                                    catch (Exception)
                                    {
                                        throw;
                                    }
                                }
                            }
                            else
                            {
                                // When records already exist, the first one gets the same field
                                // values.
                                using (Record record = records[0])
                                {
                                    try
                                    {
                                        record[0].Assign(crossSectsName);
                                        record[1].Assign(sta);
                                        if (!string.IsNullOrEmpty(side))
                                        {
                                            record[2].Assign(side);
                                        }
                                        if (!string.IsNullOrEmpty(material))
                                        {
                                            record[3].Assign(material);
                                        }
                                        if (!string.IsNullOrEmpty(typicalThickness))
                                        {
                                            record[4].Assign(Convert.ToDouble(typicalThickness, CultureInfo.InvariantCulture));
                                        }
                                        record[5].Assign(string.Join(",", Items.Select(a => a.Code)));
                                        ODTable.AddRecord(record, pl3.Id);
                                        records.UpdateRecord(record);
                                    }
                                    catch (Exception)
                                    {
                                        throw;
                                    }

                                }
                            }
                        }
                    }
                }
            }
        }
    }
}
