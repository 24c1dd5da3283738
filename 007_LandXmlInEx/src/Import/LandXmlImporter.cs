using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Runtime;
using LandXmlInEx.GeneralImport;
using System.IO;

namespace LandXmlInEx.Import
{
    /// <summary>
    /// The command: picks the file (and one alignment of several), has the host import the
    /// geometry, then runs the builders on the file once that import has ended.
    /// </summary>
    public class LandXmlImporter
    {
        [CommandMethod("AeccJpLandXMLIn")]
        public void LandXmlIn()
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            var res = doc.Editor.GetString(new PromptStringOptions("\nLandXMLファイル: ") { AllowSpaces = true });
            if (res.Status != PromptStatus.OK || !File.Exists(res.StringResult))
            {
                return;
            }
            string file = res.StringResult;
            var output = new OutputLandXml();
            if (output.IsMultiLine(file))
            {
                if (!output.Execute(file))
                {
                    return;
                }
                file = Path.Combine(Path.GetTempPath(), "newlandxml.xml");
            }
            CommandEventHandler ended = null;
            ended = (sender, e) =>
            {
                if (e.GlobalCommandName.TrimStart('-') != "AECCLANDXMLIN") return;
                doc.CommandEnded -= ended;
                Importer.Import(file);
            };
            doc.CommandEnded += ended;
            doc.SendStringToExecute($".-AeccLandXMLIn \"{file}\"\r", true, false, false);
        }
    }
}
