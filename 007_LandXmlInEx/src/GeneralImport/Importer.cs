/*
 * Reads a LandXML 1.2 file and writes what it holds into the drawing through the builders, all
 * inside one transaction. Drawing-wide settings come first: units, coordinate system, author and
 * Application properties. Then each Alignment element is matched by name to an existing alignment,
 * and skipped when none matches; its description, speed, superelevation, widening, sites and cross
 * sections go to the builders. Points and point-group numbers gathered in Stack are created and
 * assigned after the loop. The transaction commits last, so an exception anywhere leaves none of
 * it in the drawing.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Gis.Map;
using Autodesk.Gis.Map.ObjectData;
using DataType = Autodesk.Gis.Map.Constants.DataType;
using Table = Autodesk.Gis.Map.ObjectData.Table;
using LandXmlInEx.Builder;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;

namespace LandXmlInEx.GeneralImport
{
    /// <summary>
    /// Reads a LandXML 1.2 file and hands what each element gives to the builders, in one
    /// transaction.
    /// </summary>
    public static class Importer
    {
        public static void Import(string file)
        {
            // Line info is kept so each CrossSectPnt can hand its source line number to its
            // builder.
            var xDoc = XDocument.Load(file, LoadOptions.SetLineInfo);
            var ns = new XmlNamespaceManager(new NameTable());
            // Every path must qualify elements with prefix:, which is bound here to the LandXML
            // 1.2 namespace. A file in another namespace matches nothing, so every lookup gives
            // null or an empty list.
            ns.AddNamespace("prefix", "http://www.landxml.org/schema/LandXML-1.2");
            // XPathEvaluate returns a node set for every path used here. The all helper lists that
            // set, and one takes its first item or null.
            List<object> all(XNode node, string path) => ((IEnumerable<object>)node.XPathEvaluate(path, ns)).ToList();
            object one(XNode node, string path) => all(node, path).FirstOrDefault();
            // For <Feature><Property label="designSpeed" value="60"/></Feature> under the node,
            // prop(node, "designSpeed") returns the value XAttribute, not the string "60". A
            // missing label gives null.
            object prop(XNode node, string label) => one(node, $"./prefix:Feature/prefix:Property[@label='{label}']/@value");

            var root = xDoc.Root;
            var metric = one(root, "./prefix:Units/prefix:Metric") as XElement;
            var project = one(root, "./prefix:Project") as XElement;
            var civDoc = CivilApplication.ActiveDocument;

            // Stack collects the cogo points and point-group numbers that are created after the
            // alignment loop, so it is initialized before any builder runs.
            Stack.Instance.Initialize();
            var db = HostApplicationServices.WorkingDatabase;
            using (var tr = db.TransactionManager.StartTransaction())
            using (var provider = new DBProvider(tr))
            {
                // Without Units/Metric the unit builder is skipped. The other builders get null
                // for absent attributes.
                if (metric != null)
                {
                    UnitBuilder.Instance.Build(provider, metric.Attribute("areaUnit"), metric.Attribute("linearUnit"), metric.Attribute("volumeUnit"),
                        metric.Attribute("temperatureUnit"), metric.Attribute("pressureUnit"), metric.Attribute("angularUnit"), metric.Attribute("directionUnit"));
                }
                CoordinateSystemBuilder.Instance.Build(provider, one(root, "./prefix:CoordinateSystem/@horizontalDatum"), one(root, "./prefix:CoordinateSystem/@horizontalCoordinateSystemName"));
                LandXmlSettingBuilder.Instance.Build(provider, one(root, "./prefix:Application/prefix:Author/@createdBy"), one(root, "./prefix:Application/prefix:Author/@company"));
                foreach (var name in new[] { "name", "version", "manufacturer", "timeStamp" })
                {
                    // Each Application attribute becomes a custom property named like
                    // Application.version, and its value is null when the attribute is absent.
                    CustomDWGPropertyBuilder.Instance.SetCustomProperty("Application." + name, one(root, "./prefix:Application/@" + name));
                }

                foreach (XElement ali in all(root, "./prefix:Alignments/prefix:Alignment"))
                {
                    var aliName = ali.Attribute("name");
                    // Names match case-insensitively. With no match, FirstOrDefault gives
                    // default(ObjectId), which is null, so the alignment is skipped.
                    ObjectId id = civDoc.GetAlignmentIds().Cast<ObjectId>()
                        .FirstOrDefault(a => string.Compare(((Alignment)tr.GetObject(a, OpenMode.ForRead)).Name, (string)aliName, true) == 0);
                    if (id.IsNull)
                    {
                        continue;
                    }
                    // Read once per alignment and reused for each site of its CrossSects.
                    object projectPhase = project == null ? null : prop(project, "projectPhase");
                    AlignmentDescriptionBuilder.Instance.Build(provider, id, project?.Attribute("name"), projectPhase, project == null ? null : prop(project, "applicationCriterion"),
                        one(root, "./prefix:CoordinateSystem/@verticalDatum"), prop(ali, "method"), prop(ali, "interval_main"), prop(ali, "interval_sub"),
                        prop(ali, "designGmType"), prop(ali, "classification"), prop(ali, "trafficVolume"), prop(ali, "side"), prop(ali, "normalCrown"),
                        prop(ali, "singleLaneRoad"), prop(ali, "useSlopeList"));
                    AlignmentDesignSpeedBuilder.Instance.Build(provider, id, prop(ali, "designSpeed"));

                    var superElevations = all(ali, "./prefix:Superelevation");
                    var slopeList = all(ali, "./prefix:Feature[@name='SlopeList']");
                    // SetAlignInfo runs before either Build. Superelevation elements win over a
                    // SlopeList feature, which is built together with the CoordGeom elements.
                    if (superElevations.Count > 0 || slopeList.Count > 0)
                    {
                        SuperElevationBuilder.Instance.SetAlignInfo(new List<object> { ali }, ns);
                        if (superElevations.Count > 0)
                        {
                            SuperElevationBuilder.Instance.Build(provider, id, superElevations, ns);
                        }
                        else
                        {
                            SuperElevationBuilder.Instance.Build(provider, id, slopeList, all(ali, "./prefix:CoordGeom"), ns);
                        }
                    }

                    var offsetAlignmentIds = new List<ObjectId>();
                    // The path selects Feature elements that hold a widthLeftValue or
                    // widthRightValue property. The builder may change the list passed by ref.
                    WideningBuilder.Instance.Build(provider, id, ns, all(ali, "./prefix:Feature[prefix:Property[@label='widthLeftValue' or @label='widthRightValue']]"),
                        all(ali, "./prefix:CrossSects/prefix:CrossSect"), (string)(XAttribute)prop(ali, "classification"), ref offsetAlignmentIds);

                    // With no ProfAlign, or no profile of that name, profileId stays ObjectId.Null
                    // and is passed on as such.
                    var profAlignName = (string)(XAttribute)one(ali, "./prefix:Profile/prefix:ProfAlign/@name");
                    ObjectId profileId = ((Alignment)tr.GetObject(id, OpenMode.ForRead)).GetProfileIds().Cast<ObjectId>()
                        .FirstOrDefault(p => ((Profile)tr.GetObject(p, OpenMode.ForRead)).Name == profAlignName);

                    foreach (XElement crossSects in all(ali, "./prefix:CrossSects"))
                    {
                        var crossSectsName = crossSects.Attribute("name");
                        SiteBuilder.Instance.Build(provider, crossSectsName, projectPhase, one(ali, "./prefix:Profile/prefix:ProfAlign/@name"));
                        var crossSectList = all(crossSects, "./prefix:CrossSect").Cast<XElement>().ToList();
                        // All stations of this CrossSects are added before the cogo-point builder
                        // runs for it.
                        crossSectList.ForEach(a => CgPointBuilder.Instance.AddSta(a.Attribute("sta")));
                        CgPointBuilder.Instance.Build(provider, aliName, crossSectsName);

                        // A CrossSects without a name takes its group name from
                        // Contant.GetCrossSectsName().
                        string groupName = (string)crossSectsName ?? Contant.GetCrossSectsName();
                        Table odTable = CrossSectTable();
                        // Each CrossSects gets a new sample line group on the matched alignment,
                        // shared by all its surfaces.
                        ObjectId sampleLineGroupId = SampleLineGroup.Create(groupName, id);
                        foreach (var crossSect in crossSectList)
                        {
                            // The explicit conversion throws on a missing or non-numeric sta,
                            // which ends the whole import uncommitted.
                            double sta = (double)crossSect.Attribute("sta");
                            foreach (XElement surf in all(crossSect, "./prefix:CrossSectSurf"))
                            {
                                // One PntList2D text per surface is added, then built with the
                                // section count for that surface. A missing list passes null.
                                CrossSectSurfBuilder.Instance.AddPnt((string)(XElement)one(surf, "./prefix:PntList2D"));
                                CrossSectSurfBuilder.Instance.Build(provider, odTable, sta, crossSectList.Count, (string)crossSectsName,
                                    (string)surf.Attribute("name"), (string)surf.Attribute("desc"), sampleLineGroupId, (string)crossSect.Attribute("name"));
                            }
                            foreach (XElement surf in all(crossSect, "./prefix:DesignCrossSectSurf"))
                            {
                                // All points of one design surface are added, with their line
                                // numbers, before that surface is built.
                                foreach (XElement pnt in all(surf, "./prefix:CrossSectPnt"))
                                {
                                    CrossSectPntBuilder.Instance.AddPnt((string)pnt.Attribute("dataFormat"), (string)pnt.Attribute("code"), pnt.Value, ((IXmlLineInfo)pnt).LineNumber);
                                }
                                CrossSectPntBuilder.Instance.Build(provider, odTable, sta, (string)crossSectsName, (string)surf.Attribute("name"), (string)surf.Attribute("desc"),
                                    (string)surf.Attribute("side"), (string)surf.Attribute("material"), (string)surf.Attribute("typicalThickness"), (string)surf.Attribute("closedArea"),
                                    prop(surf, "heightType"), profileId, sampleLineGroupId);
                            }
                        }
                    }
                }

                var stack = Stack.Instance;
                for (int i = 0; i < stack.CgPoint_Locations.Count; i++)
                {
                    // Locations, names and elevations are parallel lists read by the same index.
                    // The name serves as both the point name and the raw description.
                    var point = (CogoPoint)tr.GetObject(civDoc.CogoPoints.Add(stack.CgPoint_Locations[i], false), OpenMode.ForWrite);
                    point.PointName = stack.CgPoint_Names[i];
                    point.RawDescription = stack.CgPoint_Names[i];
                    point.Elevation = stack.CgPoint_Elevations[i];
                }
                foreach (var group in stack.PointNumbersInPointGroup)
                {
                    var pointGroup = (PointGroup)tr.GetObject(group.Key, OpenMode.ForWrite);
                    // Numbers 12, 13 and 20 join into the query "12,13,20", and Update applies it
                    // to the group.
                    pointGroup.SetQuery(new StandardPointGroupQuery { IncludeNumbers = string.Join(",", group.Value) });
                    pointGroup.Update();
                }
                // Nothing is written unless the whole import reaches this line, because disposing
                // an uncommitted transaction aborts it.
                tr.Commit();
            }
        }

        /// <summary>
        /// The object-data table the cross-section builders fill: section name, station, side,
        /// material, thickness and point codes.
        /// </summary>
        private static Table CrossSectTable()
        {
            // The table is defined once under this fixed name. Later calls return the existing
            // table without checking its columns.
            const string name = "LandXML_CrossSect";
            var project = HostMapApplicationServices.Application.ActiveProject;
            var tables = project.ODTables;
            if (!tables.IsTableDefined(name))
            {
                var fields = project.MapUtility.NewODFieldDefinitions();
                fields.AddColumn(FieldDefinition.Create("CrossSects", "横断名", DataType.Character), 0);
                fields.AddColumn(FieldDefinition.Create("Station", "測点", DataType.Real), 1);
                fields.AddColumn(FieldDefinition.Create("Side", "左右", DataType.Character), 2);
                fields.AddColumn(FieldDefinition.Create("Material", "材料", DataType.Character), 3);
                fields.AddColumn(FieldDefinition.Create("TypicalThickness", "厚さ", DataType.Real), 4);
                fields.AddColumn(FieldDefinition.Create("Codes", "点コード", DataType.Character), 5);
                tables.Add(name, fields, "LandXML 横断", true);
            }
            return tables[name];
        }
    }
}
