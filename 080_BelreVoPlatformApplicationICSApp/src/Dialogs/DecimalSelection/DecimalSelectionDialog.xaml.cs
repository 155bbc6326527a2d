/*
 * Code-behind that only loads the control's XAML-defined layout.
 */
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.DecimalSelection
{
    public partial class DecimalSelectionDialog : UserControl
    {
        public DecimalSelectionDialog()
        {
            InitializeComponent();
        }
    }
}
