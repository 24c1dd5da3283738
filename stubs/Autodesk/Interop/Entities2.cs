// Plain stand-in of the CAD host's API: the entities and drawing settings the profile-view overrule draws
// with (multiline text, hatch, text extents, DIMSCALE/LUPREC, linetype loading).
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum AttachmentPoint
    {
        TopLeft = 1, TopCenter = 2, TopRight = 3, MiddleLeft = 4, MiddleCenter = 5, MiddleRight = 6,
        BottomLeft = 7, BottomCenter = 8, BottomRight = 9
    }

    public partial class MText : Entity
    {
        public string Contents { get; set; } = "";
        public Point3d Location { get; set; }
        /// <summary>Radians.</summary>
        public double Rotation { get; set; }
        public double TextHeight { get; set; }
        public double Width { get; set; }
        public AttachmentPoint Attachment { get; set; } = AttachmentPoint.TopLeft;
    }

    public enum HatchPatternType { UserDefined = 0, PreDefined = 1, CustomDefined = 2 }
    public enum HatchLoopTypes { Default = 0, External = 1, Polyline = 2, Derived = 4, Textbox = 8, Outermost = 16, SelfIntersecting = 64 }

    public partial class HatchLoop
    {
        public HatchLoopTypes LoopType { get; set; }
        /// <summary>Handles of the boundary objects, space separated.</summary>
        public string Boundary { get; set; } = "";
        /// <summary>The vertices of a polyline loop, each with the bulge of the segment it starts.</summary>
        public List<BulgeVertex> Polyline { get; set; } = new List<BulgeVertex>();
    }

    public partial class BulgeVertex
    {
        public BulgeVertex() { }
        public BulgeVertex(Point2d vertex, double bulge) { Vertex = vertex; Bulge = bulge; }
        public Point2d Vertex { get; set; }
        public double Bulge { get; set; }
    }

    /// <summary>A hatch: its pattern and its loops of boundary objects.</summary>
    public partial class Hatch : Entity
    {
        public HatchPatternType PatternType { get; set; }
        public string PatternName { get; set; } = "";
        public double PatternScale { get; set; } = 1;
        public double PatternAngle { get; set; }
        public bool Associative { get; set; }
        public List<HatchLoop> Loops { get; set; } = new List<HatchLoop>();
        public void SetHatchPattern(HatchPatternType patternType, string patternName)
        {
            PatternType = patternType;
            PatternName = patternName;
        }
        public void AppendLoop(HatchLoopTypes loopType, ObjectIdCollection dbObjIds) =>
            Loops.Add(new HatchLoop { LoopType = loopType, Boundary = string.Join(" ", dbObjIds.ConvertAll(id => id.Handle.ToString())) });
        public void AppendLoop(HatchLoopTypes loopType, Point2dCollection vertices, DoubleCollection bulges) =>
            Loops.Add(new HatchLoop { LoopType = loopType, Polyline = vertices.Select((v, i) => new BulgeVertex(v, bulges[i])).ToList() });
        /// <summary>The fill follows the loops; nothing is kept beside them.</summary>
        public void EvaluateHatch(bool underEstimateNumLines) { }
    }

    public partial struct Extents2d
    {
        public Extents2d(Point2d min, Point2d max) { MinPoint = min; MaxPoint = max; }
        public Point2d MinPoint { get; }
        public Point2d MaxPoint { get; }
    }

    public partial class Database
    {
        private readonly HashSet<string> linetypes = new HashSet<string>(System.StringComparer.OrdinalIgnoreCase) { "ByLayer", "ByBlock", "Continuous" };
        public double Dimscale { get; set; } = 1.0;
        public int Luprec { get; set; } = 4;
        /// <summary>Names of the linetypes the drawing holds.</summary>
        public IEnumerable<string> Linetypes => linetypes;
        /// <summary>Loads the linetype; one the drawing holds already is a duplicate.</summary>
        public void LoadLineTypeFile(string ltName, string filename)
        {
            if (!linetypes.Add(ltName)) throw new Runtime.Exception(Runtime.ErrorStatus.DuplicateRecordName, ltName);
        }
    }
}
