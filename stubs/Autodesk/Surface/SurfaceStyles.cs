// Plain stand-in of the CAD host's civil API: surface styles, held in the drawing and found by name.
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.ApplicationServices;

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public enum SurfaceDisplayStyleType
    {
        Points = 0, Triangles = 1, Boundary = 2, MajorContour = 3, MinorContour = 4, UserContours = 5,
        Gridded = 6, Directions = 7, Elevations = 8, Slopes = 9, SlopeArrows = 10, Watersheds = 11
    }

    /// <summary>Whether one component of a style is drawn, in plan or in model view.</summary>
    public partial class DisplayStyle
    {
        public SurfaceDisplayStyleType Type { get; set; }
        public bool Model { get; set; }
        public bool Visible { get; set; } = true;
    }

    public partial class SurfaceBoundaryStyle
    {
        private readonly SurfaceStyle style;
        internal SurfaceBoundaryStyle(SurfaceStyle style) { this.style = style; }
        public bool DisplayExteriorBoundaries { get => style.DisplayExteriorBoundaries; set => style.DisplayExteriorBoundaries = value; }
        public bool DisplayInteriorBoundaries { get => style.DisplayInteriorBoundaries; set => style.DisplayInteriorBoundaries = value; }
    }

    public partial class SurfaceStyle : StyleBase
    {
        public bool DisplayExteriorBoundaries { get; set; } = true;
        public bool DisplayInteriorBoundaries { get; set; } = true;
        public List<DisplayStyle> DisplayStyles { get; set; } = new List<DisplayStyle>();
        public SurfaceBoundaryStyle BoundaryStyle => new SurfaceBoundaryStyle(this);
        public DisplayStyle GetDisplayStylePlan(SurfaceDisplayStyleType type) => Get(type, false);
        public DisplayStyle GetDisplayStyleModel(SurfaceDisplayStyleType type) => Get(type, true);

        private DisplayStyle Get(SurfaceDisplayStyleType type, bool model)
        {
            var s = DisplayStyles.FirstOrDefault(d => d.Type == type && d.Model == model);
            if (s == null) DisplayStyles.Add(s = new DisplayStyle { Type = type, Model = model });
            return s;
        }
    }

    /// <summary>The ids of the drawing's surface styles.</summary>
    public partial class SurfaceStyleCollection : IEnumerable<ObjectId>
    {
        private readonly CivilDocument doc;
        internal SurfaceStyleCollection(CivilDocument doc) { this.doc = doc; }
        public ObjectId Add(string name) => doc.Database.AddToDrawing(new SurfaceStyle { Name = name });
        public IEnumerator<ObjectId> GetEnumerator() => doc.Ids<SurfaceStyle>().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class StylesRoot
    {
        public SurfaceStyleCollection SurfaceStyles => new SurfaceStyleCollection(CivilDocument.GetCivilDocument(db));
    }
}
