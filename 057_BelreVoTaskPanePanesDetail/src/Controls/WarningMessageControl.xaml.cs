/*
 * Warning-message WPF user control whose content and behavior come entirely from its XAML markup.
 */
using System.Windows.Controls;

namespace BelreVo.TaskPane.Panes.Detail.Controls
{
    /// <summary>
    /// Interaction logic for WarningMessageControl.xaml
    /// </summary>
    public partial class WarningMessageControl : UserControl
    {
        public WarningMessageControl()
        {
            // Builds the visual tree defined in the markup; without this call the control renders
            // empty.
            InitializeComponent();
        }
    }
}
