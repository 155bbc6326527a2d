using System.Windows;
using System.Windows.Controls;
using BrataRex;
using Range = Microsoft.Office.Interop.Excel.Range;

namespace EvtaTra.UIControls
{
    /// <summary>
    /// A cell reference box in a RefCellPickerWindow: the address typed or picked in Excel (its
    /// button opens the cell picker over Excel), and the range it names in the window's Excel.
    /// </summary>
    public class CellRefPicker : UserControl
    {
        private readonly TextBox _address = new TextBox { MinWidth = 80 };

        public CellRefPicker()
        {
            var pick = new Button { Content = "...", Width = 22, Margin = new Thickness(2, 0, 0, 0) };
            pick.Click += (sender, e) => Pick();
            var panel = new DockPanel();
            DockPanel.SetDock(pick, Dock.Right);
            panel.Children.Add(pick);
            panel.Children.Add(_address);
            Content = panel;
        }

        public string Text
        {
            get => _address.Text;
            set => _address.Text = value;
        }

        /// <summary>The range the address names in the window's Excel; null when it names none.</summary>
        public Range DMRangeValue => (Window.GetWindow(this) as RefCellPickerWindow)?.CreateExcelAppAbstraction()?.SafeGetRange(Text);

        private void Pick()
        {
            var excel = (Window.GetWindow(this) as RefCellPickerWindow)?.CreateExcelAppAbstraction();
            if (excel == null) return;
            using (var picker = new CellRefPickerFormForRalroMex(true, excel))
            {
                picker.Initialize(Text);
                picker.ShowDialog();
                if (!picker.Canceled) Text = picker.SelectedCellAddress;
            }
        }
    }
}
