/*
 * Fills the selection window with every profile except those of type EG, walking each alignment in
 * the document, offset alignments included.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;

namespace AlignmentCalc._Windows
{
    public class ProfileWindow : SelectionWindow
    {
        /// <summary>
        /// As in the alignment window, the shared static title is set only after the base
        /// constructor has filled the list.
        /// </summary>
        public ProfileWindow(CivilDocument civDoc, Transaction ts) : base(civDoc, ts) => WindowTitle = "縦断を選択";
        protected override void InitializeIdNameCol(CivilDocument civDoc, Transaction ts)
        {
            foreach (ObjectId alignId in civDoc.GetAlignmentIds())
            {
                var align = ts.GetObject(alignId, OpenMode.ForRead) as Alignment;
                var alignName = align.Name;

                foreach (ObjectId profId in align.GetProfileIds())
                {
                    var prof = ts.GetObject(profId, OpenMode.ForRead) as Profile;
                    var profName = prof.Name;

                    if (prof.ProfileType == ProfileType.EG)
                    {
                        continue;
                    }
                    // The label joins alignment and profile names, so profiles that share a name
                    // under different alignments can be told apart.
                    IdNameCol.Add(new()
                    {
                        Id = profId,
                        Name = $"線形 : {alignName} / 縦断 : {profName}"
                    });
                }
            }
        }
    }
}
