/*
 * Fills the shared selection window with every alignment in the document except offset alignments,
 * listed by name under the title 線形を選択.
 */
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;

namespace AlignmentCalc._Windows
{
    public class AlignmentWindow : SelectionWindow
    {
        /// <summary>
        /// WindowTitle is static, so this sets it for every selection window, and only after the
        /// base constructor has already filled the list.
        /// </summary>
        public AlignmentWindow(CivilDocument civDoc, Transaction ts) : base(civDoc, ts) => WindowTitle = "線形を選択";
        protected override void InitializeIdNameCol(CivilDocument civDoc, Transaction ts)
        {
            foreach (ObjectId alignId in civDoc.GetAlignmentIds())
            {
                var align = ts.GetObject(alignId, OpenMode.ForRead) as Alignment;
                var alignName = align.Name;

                if (align.IsOffsetAlignment)
                {
                    continue;
                }
                IdNameCol.Add(new()
                {
                    Id = alignId,
                    Name = alignName
                });
            }
        }
    }
}
