/*
 * Cuts one alignment's data out of a LandXML 1.2 file and writes it as a new LandXML document.
 * Execute parses the file and gathers the sections it needs by XPath. It then has the user pick an
 * alignment name in a dialog. It puts units, application, project, coordinate system, CgPoints,
 * that alignment, its roadway and its surfaces under a fresh root and saves the result to the temp
 * folder. surfaceXelementCreation chooses surfaces, with TryAddMatchingChildElements and two
 * attribute helpers doing the matching. IsMultiLine tells whether a file holds two or more
 * alignments.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Runtime;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using System.Xml.XPath;

namespace LandXmlInEx;
public class OutputLandXml
{
    /// <summary>
    /// Start station of the chosen alignment, kept on the instance: when staStart is missing, the
    /// value from an earlier Execute call, or 0, stays in use.
    /// </summary>
    private double AlignmentBegin { get; set; }
    /// <summary>
    /// End station, stored as AlignmentBegin plus the source length, so the length written out is
    /// End minus Begin.
    /// </summary>
    private double AlignmentEnd { get; set; }
    /// <summary>
    /// Returns true after writing newlandxml.xml into the temp folder. Returns false when the
    /// dialog gives an empty name or when no child of an Alignments group has a name attribute
    /// equal to it.
    /// </summary>
    public Boolean Execute(string temppath)
    {
        // The reader stays in a variable because its NameTable is reused below for the namespace
        // manager.
        XmlReader xr = XmlReader.Create(new StringReader(File.ReadAllText(temppath)));
        XDocument xDoc = XDocument.Load(xr, LoadOptions.SetLineInfo);
        var ns = new XmlNamespaceManager(xr.NameTable);
        // XPath needs a prefix bound to the LandXML 1.2 namespace; elements in any other namespace
        // match none of the queries and yield empty lists.
        ns.AddNamespace("prefix", "http://www.landxml.org/schema/LandXML-1.2");
        // Each XPath result is a node sequence held as objects, later cast back to XElement or
        // XAttribute where used.
        List<object> alignments = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:Alignments/prefix:Alignment", ns)).ToList();
        List<object> alignmentGroups = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:Alignments", ns)).ToList();
        List<object> cgLoc = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:CgPoints", ns)).ToList();
        List<object> allSurface = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:Surfaces/prefix:Surface", ns)).ToList();
        List<object> allSurfacepnt = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:Surfaces/prefix:Surface/prefix:Feature/prefix:Property", ns)).ToList();
        List<object> allRoadWay = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:Roadways/prefix:Roadway", ns)).ToList();
        List<object> metric = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:Units/prefix:Metric", ns)).ToList();
        List<object> author = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:Application/prefix:Author", ns)).ToList();
        // Attribute queries keep only the first match and give null when absent; getValue turns
        // that null into an empty string.
        object application = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:Application/@name", ns)).FirstOrDefault();
        object appVersion = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:Application/@version", ns)).FirstOrDefault();
        object manufcturer = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:Application/@manufacturer", ns)).FirstOrDefault();
        object manufcturerUrl = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:Application/@manufacturerURL", ns)).FirstOrDefault();
        object timeStamp = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:Application/@timeStamp", ns)).FirstOrDefault();
        List<object> prjFeature = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:Project/prefix:Feature", ns)).ToList();

        object prjName = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:Project/@name", ns)).FirstOrDefault();
        List<object> cdsFeature = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:CoordinateSystem/prefix:Feature", ns)).ToList();
        object cdsName = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:CoordinateSystem/@name", ns)).FirstOrDefault();
        object cdsHzDatum = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:CoordinateSystem/@horizontalDatum", ns)).FirstOrDefault();
        object cdsVzDatum = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:CoordinateSystem/@verticalDatum", ns)).FirstOrDefault();
        object cdsHzCsName = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:CoordinateSystem/@horizontalCoordinateSystemName", ns)).FirstOrDefault();
        string lineName = string.Empty;


        // Key and value are the same alignment name. Add throws if two alignments share a name or
        // one lacks a name attribute, since a null key is rejected.
        Dictionary<string, String> name_dictionary = new Dictionary<string, String >();
        alignments.ForEach(alignment =>
                                {
                                    XAttribute name = ((XElement)alignment).Attribute("name");
                                    name_dictionary.Add((string)name, (string)name);
                                });

        DataSelectForm selectForm = new DataSelectForm(name_dictionary);
        selectForm.ShowDialog();
        lineName = selectForm.getLineName();
        // An empty name from the dialog means nothing was chosen, and no file is written.
        if (string.Empty.Equals(lineName))
        {
            return false;
        }
        // Searches every child of every Alignments group for a name attribute equal to the choice;
        // the first hit builds and saves the output and returns, so later hits are never reached.
        foreach (var i in alignmentGroups)
        {
            XElement element = (XElement)i;
            foreach (XElement child in element.Elements())
            {
                foreach (XAttribute attribute in child.Attributes())
                {
                    if (attribute.Name == "name" && attribute.Value.Equals(lineName))
                    {

                        XNamespace xsi = "http://www.w3.org/2001/XMLSchema-instance";
                        XNamespace prefix = "http://www.landxml.org/schema/LandXML-1.2";

                        // The date and time come from the local clock, written as xs:date and xs:time.
                        var xlm = new XElement(prefix + "LandXML",
                                new XAttribute(XNamespace.Xmlns + "xsi", "http://www.w3.org/2001/XMLSchema-instance"),
                                new XAttribute(xsi + "schemaLocation", "http://www.landxml.org/schema/LandXML-1.2 http://www.landxml.org/schema/LandXML-1.2/LandXML-1.2.xsd"),
                                new XAttribute("date", DateTime.Now.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)),
                                new XAttribute("time", DateTime.Now.ToString("HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)),
                                new XAttribute("version", "1.2"),
                                new XAttribute("language", "Japanese"),
                                new XAttribute("readOnly", "false"));

                        // Source elements that already have a parent are copied when added to a
                        // new element, so the loaded document is left unchanged.
                        var units = new XElement(prefix + "Units",
                          metric.Select(item => item));

                        var application_elements = new XElement(prefix + "Application",
                            new XAttribute("manufacturer", getValue(manufcturer)),
                            new XAttribute("manufacturerURL", getValue(manufcturerUrl)),
                            new XAttribute("name", getValue(application)),
                            new XAttribute("version", getValue(appVersion)),
                            new XAttribute("timeStamp", getValue(timeStamp)),
                            author.Select(item => item));

                        var project_elements = new XElement(prefix + "Project",
                            new XAttribute("name", getValue(prjName)),
                            prjFeature.Select(item => item));

                        var cdSys = new XElement
                        (
                        prefix + "CoordinateSystem",
                                 new XAttribute("name", getValue(cdsName)),
                                 new XAttribute("horizontalDatum", getValue(cdsHzDatum)),
                                 new XAttribute("verticalDatum", getValue(cdsVzDatum)),
                                 new XAttribute("horizontalCoordinateSystemName", getValue(cdsHzCsName)),
                            cdsFeature.Select(item => item)
                        );

                        // These empty sections stay in the output when nothing matches the chosen
                        // name.
                        var xcgLocDesc = new XElement(
                         prefix + "CgPoints"
                     );
                        var landXmlAliDesc = new XElement(
                         prefix + "Alignments"
                     );
                        var allRoadWayElement = new XElement(
                        prefix + "Roadways"
                        );
                        var allSurfaceElement = new XElement(
                        prefix + "Surfaces"
                        );

                        // Fallback alignment content: the whole matching group with all its
                        // children, kept only if no Alignment in the document has the chosen name.
                        landXmlAliDesc = new XElement(
                        prefix + "Alignments",
                        new XAttribute("name", element.Attribute("name")?.Value ?? ""),
                        element.Elements().Select(item => item));
                        // Scans all Alignment elements in the file, not only this group; when
                        // several share the name, the last one wins.
                        foreach (var ele in alignments)
                        {
                            string name = ((XElement)ele).Attribute("name").Value;
                            if (name.Equals(lineName))
                            {
                                string staStart = ((XElement)ele).Attribute("staStart")?.Value;
                                string length = ((XElement)ele).Attribute("length")?.Value;
                                if (staStart != null)
                                {
                                    // Parsed with the invariant culture, so a dot is the decimal
                                    // separator; a malformed value throws FormatException.
                                    AlignmentBegin = Convert.ToDouble(staStart, System.Globalization.CultureInfo.InvariantCulture);
                                }
                                if (length != null)
                                {
                                    // Example: staStart 100 and length 250.5 give AlignmentEnd
                                    // 350.5, and the written length is 350.5 - 100 = 250.5.
                                    AlignmentEnd = AlignmentBegin + Convert.ToDouble(length, System.Globalization.CultureInfo.InvariantCulture);
                                }

                                // The new group holds one Alignment with the source children.
                                // Beside it sits one Feature that gathers the children of every
                                // Feature next to the source alignment in its parent group.
                                landXmlAliDesc = new XElement(
                                     prefix + "Alignments", "",
                                     new XElement(prefix + "Alignment",
                                         new XAttribute("name", name),
                                         new XAttribute("staStart", AlignmentBegin.ToString(System.Globalization.CultureInfo.InvariantCulture)),
                                         new XAttribute("length", (AlignmentEnd - AlignmentBegin).ToString(System.Globalization.CultureInfo.InvariantCulture)),
                                         ((XElement)ele).Elements().Select(item => item)
                                         ),
                                     new XElement(prefix + "Feature",
                                                                  ((XElement)ele).Parent.Elements()
                                           .Where(a => a.Name.LocalName == "Feature")
                                    .Elements()
                             )
                                );
                            }
                        }

                        // Keeps the CgPoints group whose desc equals the chosen name; the last
                        // match wins, and a match without a name attribute throws.
                        foreach (var ele in cgLoc)
                        {
                            string cgPointDesc = ((XElement)ele).Attribute("desc")?.Value ?? "";
                            if (cgPointDesc.Equals(lineName))
                            {
                                // The Where filter repeats the desc test that already passed, so
                                // every point in the group is copied.
                                xcgLocDesc = new XElement(
                                    prefix + "CgPoints",
                                    new XAttribute("name", ((XElement)ele).Attribute("name").Value),
                                    new XAttribute("desc", ((XElement)ele).Attribute("desc").Value),
                                    ((XElement)ele).Elements().Where(item => cgPointDesc == lineName)
                                );
                            }
                        }

                        var thisRoad = default(XElement);
                        // A roadway matches only when its whole alignmentRefs value equals the
                        // name, so a list of several references does not match; a roadway without
                        // that attribute throws.
                        foreach (var ele in allRoadWay)
                        {
                            string aliRefs = ((XElement)ele).Attribute("alignmentRefs").Value;
                            if (aliRefs.Equals(lineName))
                            {
                                // The copied Roadway gets an empty name and keeps its children;
                                // thisRoad remembers the source so its surfaceRefs can choose
                                // surfaces later.
                                allRoadWayElement = new XElement(
                                 prefix + "Roadways",
                                 "",
                                 new XElement(
                                     prefix + "Roadway",
                                     new XAttribute("name", ""),
                                     new XAttribute("alignmentRefs", aliRefs),
                                     ((XElement)ele).Elements().Where(item => aliRefs == lineName)
                                         )
                                     );
                                thisRoad = ((XElement)ele);
                            }

                        }
                        // No roadway matched, so the output gets an empty Roadways element.
                        if (thisRoad == null)
                        {
                            allRoadWayElement = new XElement(
                                     prefix + "Roadways"
                                     );
                        }

                        // thisRoad may be null here, in which case surface selection falls back to
                        // the Surfaces group name.
                        allSurfaceElement = surfaceXelementCreation(prefix, lineName, allSurfacepnt, allSurface, thisRoad);
                        // Sections are added under the root in this order.
                        xlm.Add(units, application_elements, project_elements, cdSys, xcgLocDesc, landXmlAliDesc,
                             allRoadWayElement, allSurfaceElement);

                        var xDocument = new XDocument();
                        xDocument.Add(xlm);
                        // Always the same file in the temp folder, overwritten on each successful
                        // run.
                        xDocument.Save(Path.Combine(Path.GetTempPath(), "newlandxml.xml"));
                        return true;
                    }
                }
            }
        }
        return false;
    }
    /// <summary>
    /// Builds the Surfaces section in up to two passes. First, a surface Property whose first
    /// attribute value is alignmentRefs and whose last attribute value is the line name brings in
    /// its Surface. If any of these match, that result is returned. Otherwise, a roadway with
    /// surfaceRefs has each listed surface copied once. Without one, the first Surfaces group named
    /// after the line is returned whole. When nothing matches, an empty Surfaces element comes
    /// back.
    /// </summary>
    private XElement surfaceXelementCreation(XNamespace prefix, string lineName, List<object> surfaceProperty, List<object> surface, XElement thisRoad)
    {
        bool result = false;
        XElement addElement = new XElement(prefix + "Surfaces");
        foreach (XElement xsfp in surfaceProperty)
        {
            if (xsfp.Attribute("value")?.Value != null)
            { 
                // The test goes by attribute position: the first attribute's value must be
                // alignmentRefs and the last attribute's value the line name, whatever those
                // attributes are called.
                if (xsfp.FirstAttribute.Value == "alignmentRefs")
                { 

                    if (xsfp.LastAttribute.Value.Equals(lineName))
                    {
                        // OR-ing keeps result true once any property has matched, even if later
                        // ones do not.
                        result |= TryAddMatchingChildElements(addElement, xsfp, lineName);

                    }
                }
            }
        }

        if (result)
        {
            return addElement;
        }

        foreach (XElement xsf in surface)
        {
            // Every surface must have a name attribute, or this throws.
            string surfaceName = xsf.Attribute("name").Value;
            string sfsName = "";
            if (xsf.Parent.Attribute("name")!=null)
            {
                sfsName = xsf.Parent.Attribute("name").Value;
            }
            
            if (thisRoad?.Attribute("surfaceRefs") != null)
            {
                // surfaceRefs is a space-separated list; empty entries from repeated spaces are
                // dropped before the exact name lookup.
                if (thisRoad.Attribute("surfaceRefs").Value.Split(' ', StringSplitOptions.RemoveEmptyEntries).Contains(surfaceName))
                {
                    string firstAttrValue = xsf.FirstAttribute.Value;
                    // Skips a surface whose first attribute value equals that of one already
                    // added, so a surface repeated in the source appears once.
                    bool exists = addElement.Elements()
                       .Any(x => x.FirstAttribute?.Value == firstAttrValue);

                    if (exists)
                        continue;
                    // Adding a parented surface copies it, leaving the source document as it was.
                    addElement.Add(xsf);
                }
            }
            else
            {
                if (sfsName.Equals(lineName))
                {
                    // Returns at once with every surface of the first group named after the line;
                    // the Where test always holds here, as sfsName already equals lineName.
                    return new XElement(prefix + "Surfaces",
                        new XAttribute("name", sfsName),
                        xsf.Parent.Elements()
                        .Where(item => sfsName == lineName)
                    );
                }
            }
        }

        return addElement;
    }
    /// <summary>
    /// Walks from a surface Property up through its Feature to the Surface (candidate) and the
    /// enclosing Surfaces group. It copies the Surface into parentElement when the first attribute
    /// value of either equals lineName. Returns true on a match whether the copy is new or one with
    /// the same first attribute value is already there. Returns false when an element is missing,
    /// lacks attributes or does not match. Example: a Surface whose first attribute is EG, in a
    /// group whose first attribute is Road1, with lineName Road1, is added once.
    /// </summary>
    private bool TryAddMatchingChildElements(XElement parentElement, XElement xsfp, string lineName)
    {
        if (parentElement == null || xsfp == null)
            return false;

        XElement candidate = xsfp.Parent?.Parent;
        XElement grandParent = candidate?.Parent;

        if (!HasFirstAttr(candidate) || !HasFirstAttr(grandParent))
            return false;

        bool lineMatch = AttrEquals(grandParent, lineName);
        bool candidateMatch = AttrEquals(candidate, lineName);

        if (!lineMatch && !candidateMatch)
            return false;

        if (parentElement.Elements().Any(e => AttrEquals(e, candidate.FirstAttribute.Value)))
            return true;

        // new XElement(candidate) makes a deep copy, so the Surface is not moved out of the source
        // tree.
        parentElement.Add(new XElement(candidate));
        return true;
    }

    /// <summary>
    /// False for a null element or one without attributes.
    /// </summary>
    private bool HasFirstAttr(XElement e) => e?.FirstAttribute != null;

    /// <summary>
    /// Compares only the first attribute, by position; an element with no attributes yields null,
    /// which never equals a non-null value.
    /// </summary>
    private bool AttrEquals(XElement e, string value) => e.FirstAttribute?.Value == value;


    /// <summary>
    /// Parses the file the same way as Execute and returns true when it holds two or more Alignment
    /// elements across all Alignments groups.
    /// </summary>
    public Boolean IsMultiLine(string xmlPath)
    {
        XmlReader xr = XmlReader.Create(new StringReader(File.ReadAllText(xmlPath)));
        XDocument xDoc = XDocument.Load(xr, LoadOptions.SetLineInfo);

        var ns = new XmlNamespaceManager(xr.NameTable);
        ns.AddNamespace("prefix", "http://www.landxml.org/schema/LandXML-1.2");
        List<object> alignments = ((IEnumerable<object>)xDoc.XPathEvaluate(".//prefix:Alignments/prefix:Alignment", ns)).ToList();
        if (alignments.Count >= 2)
        {
            return true;
        }
        return false;
    }
    /// <summary>
    /// Turns an XPath attribute result into its text, or an empty string when the query found
    /// nothing; any non-null argument must be an XAttribute.
    /// </summary>
    internal string getValue(object obj)
    {
        if (obj == null)
        {
            return "";
        }
        return ((XAttribute)obj).Value;
    }

}
