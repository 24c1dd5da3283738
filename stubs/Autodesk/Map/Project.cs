// Plain stand-in of the CAD host's map extension API (the project of the active drawing), only what the add-ins call.
using Autodesk.Gis.Map.ObjectData;
using Autodesk.Gis.Map.Project;
using Autodesk.Gis.Map.Utilities;
using AcApp = Autodesk.AutoCAD.ApplicationServices.Application;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public partial class Database
    {
        /// <summary>The map coordinate system code of the drawing (null when none is set).</summary>
        public string MapCoordinateSystem { get; set; }
    }
}

namespace Autodesk.Gis.Map
{
    public static class HostMapApplicationServices
    {
        public static MapApplication Application { get; } = new MapApplication();
    }

    public class MapApplication
    {
        /// <summary>The project of the active drawing.</summary>
        public ProjectModel ActiveProject => new ProjectModel(AcApp.DocumentManager.MdiActiveDocument.Database);
    }
}

namespace Autodesk.Gis.Map.Project
{
    public class ProjectModel
    {
        private readonly Autodesk.AutoCAD.DatabaseServices.Database db;
        internal ProjectModel(Autodesk.AutoCAD.DatabaseServices.Database db) { this.db = db; }

        /// <summary>The drawing's coordinate system code.</summary>
        public string Projection
        {
            get => db.MapCoordinateSystem ?? "";
            set => db.MapCoordinateSystem = value ?? "";
        }

        public Tables ODTables => new Tables(db);

        public MapUtility MapUtility { get; } = new MapUtility();
    }
}

namespace Autodesk.Gis.Map.Utilities
{
    public class MapUtility
    {
        public FieldDefinitions NewODFieldDefinitions() => new FieldDefinitions();
    }
}
