/*
 * Base WPF window for picking one object from a combo box. A subclass fills IdNameCol and the
 * first entry is preselected. After the window closes, Status and SelectedIdName tell the caller
 * what was chosen.
 */
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices;

namespace AlignmentCalc._Windows
{
    public abstract partial class SelectionWindow : Window
    {
        public static string WindowTitle { get; protected set; } = "";
        public SelectionWindowStatus Status { get; protected set; }
        public ObservableCollection<IdName> IdNameCol { get; protected set; } = new();
        public IdName SelectedIdName { get; protected set; } = new();

        public SelectionWindow(CivilDocument civDoc, Transaction ts)
        {
            InitializeComponent();
            // This virtual call runs before the subclass constructor body, so the override must
            // not rely on anything that body sets.
            InitializeIdNameCol(civDoc, ts);
            InitializeSelectedIdName();
        }

        protected abstract void InitializeIdNameCol(CivilDocument civDoc, Transaction ts);
        protected void InitializeSelectedIdName()
        {
            // Must run after InitializeIdNameCol; an empty list leaves SelectedIdName null.
            SelectedIdName = IdNameCol.FirstOrDefault()!;
        }
        private void CloseIfDataEmpty()
        {
            if (IdNameCol.Count != 0)
            {
                return;
            }

            _ = MessageBox.Show("ファイル内に該当データがありません。", "エラー", MessageBoxButton.OK);
            Status = SelectionWindowStatus.Canceled;
            Close();
        }
        private void SelectionWindow_Loaded(object sender, RoutedEventArgs e)
        {
            CloseIfDataEmpty();
            DataContext = this;
            // Selecting index 0 keeps the combo box in step with the first entry preselected in
            // the constructor.
            ComboBox_IdName.SelectedIndex = 0;
        }
        private void SelectionWindow_Closing(object sender, RoutedEventArgs e)
        {
            Status = SelectionWindowStatus.Canceled;
            Close();
        }
        private void IdNameComboBox_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            // A selection that is missing or not an IdName leaves SelectedIdName null.
            SelectedIdName = ComboBox_IdName.SelectedItem as IdName ?? null!;
        }
        private void Btn_OK_Click(object sender, RoutedEventArgs e)
        {
            // Status is set before Close so the caller reads OK once the window has closed.
            Status = SelectionWindowStatus.OK;
            Close();
        }
    }
}
