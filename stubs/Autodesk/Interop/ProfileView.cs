// Plain stand-in of the CAD host's civil API: profile views (a graph of an alignment's profiles over a
// station and elevation range, with bands below it), their view and band styles, and the station label
// sets of an alignment. Plain properties and lists, so a drawing can set them.
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.Civil.DatabaseServices
{
    /// <summary>One band under the graph: its style, the profiles it shows, and the gap above it.</summary>
    public partial class ProfileViewBand
    {
        public ObjectId BandStyleId { get; set; }
        public ObjectId Profile1Id { get; set; }
        public ObjectId Profile2Id { get; set; }
        /// <summary>Gap to the graph or the band above, in the same units as the band height.</summary>
        public double Gap { get; set; }
    }

    public partial class ProfileView : Entity
    {
        public string Name { get; set; } = "";
        public ObjectId AlignmentId { get; set; }
        public ObjectId StyleId { get; set; }
        /// <summary>Lower left corner of the graph: StationStart at ElevationMin.</summary>
        public Point3d Location { get; set; }
        public double StationStart { get; set; }
        public double StationEnd { get; set; }
        public double ElevationMin { get; set; }
        public double ElevationMax { get; set; }
        /// <summary>Vertical exaggeration: drawing units per elevation unit (one per station unit across).</summary>
        public double VerticalScale { get; set; } = 10;
        public List<ProfileViewBand> Bands { get; set; } = new List<ProfileViewBand>();

        public bool FindXYAtStationAndElevation(double station, double elevation, ref double x, ref double y)
        {
            x = Location.X + station - StationStart;
            y = Location.Y + (elevation - ElevationMin) * VerticalScale;
            return station >= StationStart && station <= StationEnd && elevation >= ElevationMin && elevation <= ElevationMax;
        }
    }

    /// <summary>A station label set of an alignment: major or minor stations every Increment, with the label text.</summary>
    public partial class StationLabelSet
    {
        public bool Major { get; set; } = true;
        public double Increment { get; set; } = 100;
        public string StyleName { get; set; } = "";
        /// <summary>The label's text, e.g. "No.&lt;[Station Value]&gt;".</summary>
        public string Contents { get; set; } = "";
    }

    public partial class Alignment
    {
        public List<StationLabelSet> StationLabelSets { get; set; } = new List<StationLabelSet>();
    }
}

namespace Autodesk.Civil.DatabaseServices.Styles
{
    /// <summary>A profile view style: its name and its left (elevation) axis.</summary>
    public partial class ProfileViewStyle : DBObject
    {
        public string Name { get; set; } = "";
        public double AxisOffset { get; set; }
        public string AxisLayer { get; set; } = "0";
        public int AxisColor { get; set; } = 256;
        public double MajorTickInterval { get; set; } = 10;
        public double MajorTickSize { get; set; } = 0.005;
        /// <summary>Text height of the major tick labels.</summary>
        public double MajorTickHeight { get; set; } = 0.0025;
        public string MajorTickText { get; set; } = "<[Profile View Point Elevation(Uft|P3)]>";
        public double MinorTickInterval { get; set; } = 1;
        public double MinorTickSize { get; set; } = 0.0025;
    }

    public enum BandStyleType { Text = 0, Graph = 1, HorizontalGeometry = 2, Feature = 3, Profile = 4 }

    /// <summary>A band style: name, kind, height, title box, display layer and colour, and its label.</summary>
    public partial class BandStyle : DBObject
    {
        public string Name { get; set; } = "";
        public BandStyleType Type { get; set; }
        public double Height { get; set; } = 0.015;
        public string Layer { get; set; } = "0";
        public int Color { get; set; } = 256;
        public string TitleText { get; set; } = "";
        public double TitleOffset { get; set; }
        public double TitleWidth { get; set; } = 0.02;
        public double TitleTextHeight { get; set; } = 0.0025;
        /// <summary>The label's text; "|Pn" in it sets n decimals.</summary>
        public string LabelContents { get; set; } = "<[Station Value(Uft|P3)]>";
        public double LabelHeight { get; set; } = 0.0025;
        public int LabelColor { get; set; } = 256;
        public double LabelTickSize { get; set; } = 0.001;
    }
}

namespace Autodesk.Civil.Settings
{
    public partial class SettingsDrawing
    {
        /// <summary>The drawing scale of the unit and zone settings (1000 for 1:1000).</summary>
        public double DrawingScale { get; set; } = 1000;
    }
}
