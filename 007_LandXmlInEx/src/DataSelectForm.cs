/*
 * Shows the keys of the given dictionary in a list with the first one preselected. After OK it
 * returns the value stored under the chosen key; a cancel or no selection gives an empty string.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace LandXmlInEx
{
    /// <summary>
    /// Lists the alignments of a LandXML file and lets the user pick one.
    /// </summary>
    public class DataSelectForm : Form
    {
        private readonly Dictionary<string, string> _names;
        private readonly ListBox lineListBox = new ListBox { Name = "lineListBox", Dock = DockStyle.Fill };
        private readonly Button okButton = new Button { Name = "okButton", Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Right };
        private readonly Button cancelButton = new Button { Name = "cancelButton", Text = "キャンセル", DialogResult = DialogResult.Cancel, Dock = DockStyle.Right };

        public DataSelectForm(Dictionary<string, string> names)
        {
            _names = names;
            Text = "線形の選択";
            ClientSize = new Size(320, 240);
            StartPosition = FormStartPosition.CenterScreen;
            var buttons = new Panel { Dock = DockStyle.Bottom, Height = 30 };
            buttons.Controls.Add(okButton);
            buttons.Controls.Add(cancelButton);
            // The Fill list box is added before the bottom panel, so it is docked last and takes
            // the space above the buttons. In the panel, Cancel is added later, so it docks first
            // at the far right, with OK to its left.
            Controls.Add(lineListBox);
            Controls.Add(buttons);
            AcceptButton = okButton;
            CancelButton = cancelButton;
            foreach (var name in names.Keys)
            {
                lineListBox.Items.Add(name);
            }
            if (lineListBox.Items.Count > 0)
            {
                // Preselecting lets Enter return the first entry. An empty dictionary leaves
                // nothing selected.
                lineListBox.SelectedIndex = 0;
            }
        }

        /// <summary>
        /// The chosen alignment's name; "" when the dialog was cancelled or nothing is selected.
        /// </summary>
        public string getLineName()
        {
            if (DialogResult != DialogResult.OK || lineListBox.SelectedItem == null)
            {
                return "";
            }
            return _names[(string)lineListBox.SelectedItem];
        }
    }
}
