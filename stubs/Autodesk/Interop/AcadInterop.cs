// Plain stand-in of the CAD host's COM automation API: the application object (found by its ProgId),
// its active document and that document's database, as views of the running host.
using System;
using System.Linq;
using System.Runtime.InteropServices;
using Autodesk.AutoCAD.ApplicationServices;

namespace Autodesk.AutoCAD.Interop
{
    public interface IAcadApplication
    {
        bool Visible { get; set; }
        AcadDocument ActiveDocument { get; }
        object GetInterfaceObject(string ProgID);
    }

    [ProgId("AutoCAD.Application")]
    public partial class AcadApplication : IAcadApplication
    {
        public bool Visible { get; set; }
        public AcadDocument ActiveDocument => new AcadDocument(Application.DocumentManager.MdiActiveDocument);

        /// <summary>Makes the object of the class whose ProgId is asked for, as the host does for its extensions.</summary>
        public object GetInterfaceObject(string ProgID) =>
            Activator.CreateInstance(typeof(AcadApplication).Assembly.GetTypes()
                .First(t => t.GetCustomAttributes(typeof(ProgIdAttribute), false).Cast<ProgIdAttribute>().Any(p => p.Value == ProgID)));
    }

    public partial class AcadDocument
    {
        internal AcadDocument(Document document) { Document = document; }
        internal Document Document { get; }
        public string Name => Document.Name;
        public Common.AcadDatabase Database => new Common.AcadDatabase(Document.Database);
        /// <summary>A command string sent to the host; the runner prints it after the command ends.</summary>
        public void SendCommand(string command) => Document.SentCommands.Enqueue(command);
    }
}

namespace Autodesk.AutoCAD.Interop.Common
{
    public partial class AcadDatabase
    {
        internal AcadDatabase(DatabaseServices.Database database) { Database = database; }
        internal DatabaseServices.Database Database { get; }
    }
}
