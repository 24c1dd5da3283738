using Autodesk.AutoCAD.ApplicationServices;

namespace DMOut.Common
{
    public static class AcadUtil
    {
        /// <summary>Writes a message on the active document's command line.</summary>
        public static void ShowMsg(string msg)
        {
            Application.DocumentManager.MdiActiveDocument?.Editor.WriteMessage(msg);
        }
    }

    /// <summary>基準点: the base point of the DM output (drawing X east, Y north).</summary>
    public static class FrameOrg
    {
        public static double Xcor { get; set; }
        public static double Ycor { get; set; }
    }
}
