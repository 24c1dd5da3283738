/*
 * Immutable record of one cross section's station, name and offset, all kept as unparsed text.
 * WideningData parses the station and offset with the invariant culture and matches widening rows
 * against the name and station.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.DatabaseServices;

namespace LandXmlInEx.Models
{
    public class CrossSectsForWideningData
    {
        public string CrossSta { get; private set; }
        public string CrossName { get; private set; }
        public string CallOffset { get; private set; }

        public CrossSectsForWideningData(string crossSta, string crossName, string callOffset)
        {
            CrossSta = crossSta;
            CrossName = crossName;
            CallOffset = callOffset;
        }
    }
}
