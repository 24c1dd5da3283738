/*
 * Collects the DM output file and base point in a fixed dialog and runs the export. The base point
 * lives in FrameOrg: the constructor shows it, and a pick in the drawing replaces it. Export
 * stores the typed values back into FrameOrg, then passes them with the database and path to
 * DmWriter.Write. The dialog closes with OK only after Write reports at least one element; a blank
 * path, an unparsable coordinate or a zero count keeps it open.
 */
using System;
using System.Globalization;
using System.Windows.Forms;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.EditorInput;

namespace DMOut.Common
{
    /// <summary>
    /// DM出力のパラメータ: the output file, the base point (基準点, from and to FrameOrg; typed or
    /// picked in the drawing), and 出力, which writes model space to the DM file.
    /// </summary>
    public class FrmPara : Form
    {
        private readonly TextBox txtFile = new TextBox { Name = "txtFile", Left = 90, Top = 12, Width = 260 };
        private readonly Button btnBrowse = new Button { Name = "btnBrowse", Text = "参照...", Left = 356, Top = 10, Width = 70 };
        private readonly TextBox txtX = new TextBox { Name = "txtX", Left = 90, Top = 44, Width = 120 };
        private readonly TextBox txtY = new TextBox { Name = "txtY", Left = 230, Top = 44, Width = 120 };
        private readonly Button btnPick = new Button { Name = "btnPick", Text = "指示<", Left = 356, Top = 42, Width = 70 };
        private readonly Button btnExport = new Button { Name = "btnExport", Text = "出力", Left = 260, Top = 80, Width = 80 };
        /// <summary>
        /// Cancel closes the dialog through its DialogResult with no click handler. Export has no
        /// DialogResult, so it closes only from its own handler.
        /// </summary>
        private readonly Button btnCancel = new Button { Name = "btnCancel", Text = "キャンセル", Left = 346, Top = 80, Width = 80, DialogResult = DialogResult.Cancel };

        public FrmPara()
        {
            Text = "DM出力";
            ClientSize = new System.Drawing.Size(440, 116);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            Controls.AddRange(new Control[] {
                new Label { Text = "出力ファイル", Left = 8, Top = 15, Width = 80 }, txtFile, btnBrowse,
                new Label { Text = "基準点 X,Y", Left = 8, Top = 47, Width = 80 }, txtX, txtY, btnPick, btnExport, btnCancel });
            AcceptButton = btnExport;
            CancelButton = btnCancel;
            ShowBasePoint();
            btnBrowse.Click += BtnBrowse_Click;
            btnPick.Click += BtnPick_Click;
            btnExport.Click += BtnExport_Click;
        }

        private void ShowBasePoint()
        {
            // Both values are shown with three decimals in the invariant culture, the format
            // Export parses back. The shown text is rounded, so 12.3456 shows as 12.346, and
            // Export stores 12.346 unless the user edits it.
            txtX.Text = FrameOrg.Xcor.ToString("0.000", CultureInfo.InvariantCulture);
            txtY.Text = FrameOrg.Ycor.ToString("0.000", CultureInfo.InvariantCulture);
        }

        private void BtnBrowse_Click(object sender, EventArgs e)
        {
            using (var dlg = new SaveFileDialog { Filter = "DMファイル (*.dm)|*.dm|すべてのファイル (*.*)|*.*", DefaultExt = "dm", FileName = txtFile.Text })
                if (dlg.ShowDialog(this) == DialogResult.OK) txtFile.Text = dlg.FileName;
        }

        private void BtnPick_Click(object sender, EventArgs e)
        {
            var ed = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument.Editor;
            // The form is hidden so the drawing can take the pick, and it is shown again either
            // way. A cancelled pick leaves FrameOrg and the boxes unchanged.
            Hide();
            var res = ed.GetPoint(new PromptPointOptions("\n基準点を指示: "));
            if (res.Status == PromptStatus.OK)
            {
                FrameOrg.Xcor = res.Value.X;
                FrameOrg.Ycor = res.Value.Y;
                ShowBasePoint();
            }
            Show();
        }

        private void BtnExport_Click(object sender, EventArgs e)
        {
            if (string.IsNullOrWhiteSpace(txtFile.Text))
            {
                MessageBox.Show(this, "出力ファイルを指定してください。", "DMOut");
                return;
            }
            // Float with the invariant culture accepts "12.5" or "1e3" but rejects a comma such as
            // "12,5", so both coordinates must use a period.
            if (!double.TryParse(txtX.Text, NumberStyles.Float, CultureInfo.InvariantCulture, out var x)
                || !double.TryParse(txtY.Text, NumberStyles.Float, CultureInfo.InvariantCulture, out var y))
            {
                MessageBox.Show(this, "基準点の座標が数値ではありません。", "DMOut");
                return;
            }
            FrameOrg.Xcor = x;
            FrameOrg.Ycor = y;
            var doc = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument;
            int n;
            // The lock covers only the write and is released when Write returns or throws.
            using (doc.LockDocument())
                n = DmWriter.Write(doc.Database, txtFile.Text, x, y);
            AcadUtil.ShowMsg(n == 0 ? "\n出力する図形がありません。" : "\n" + n + " 要素を出力しました: " + txtFile.Text);
            // When no elements were written, the dialog stays open so the file or base point can
            // be changed.
            if (n == 0) return;
            DialogResult = DialogResult.OK;
            Close();
        }
    }
}
