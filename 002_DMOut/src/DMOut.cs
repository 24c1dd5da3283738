/*
 * Registers AutoCAD commands: DMOUT and AECCJPDMOUT reset FrameOrg's Xcor and Ycor to zero and
 * then open the FrmPara dialog, while dmtest only shows a test message.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Runtime;
using System;
using System.Windows.Forms;
using DMOut.Common;
using MGD = Autodesk.AutoCAD.Geometry;
using static Autodesk.AutoCAD.DatabaseServices.OpenMode;


namespace DMOut
{
    public class DMOut
    {
        [Autodesk.AutoCAD.Runtime.CommandMethod("DMOUT")]
        public void dmoutAlias()
        {
            // DMOUT calls the same routine as AECCJPDMOUT, so both command names behave
            // identically.
            dmout();
        }

        [Autodesk.AutoCAD.Runtime.CommandMethod("AECCJPDMOUT")]
        public void dmout()
        {

            // Resetting here means every run starts from a zero base point, whatever an earlier
            // run left.
            FrameOrg.Xcor = 0;    //基準点座標ＸＹとも0に初期化
            FrameOrg.Ycor = 0;

            // An exception from creating or showing the dialog is reported in an error box instead
            // of leaving the command.
            try
            {
                using FrmPara opts = new FrmPara();

                // The dialog is modal, so the command waits here until the user closes it; the form
                // is disposed when the command ends.
                Autodesk.AutoCAD.ApplicationServices.Application.ShowModalDialog(null, opts, false);

            }
            catch (System.Exception ex)
            {
                MessageBox.Show("DMOutエラー:" + ex.Message, "DMOut", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

        }

        [Autodesk.AutoCAD.Runtime.CommandMethod("dmtest")]
        public void dmtest()
        {
            AcadUtil.ShowMsg("\n** DMTEST **");

        }

    }
}
