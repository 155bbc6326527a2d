using System.Windows.Controls;

namespace BelreVo.TaskPane.Lib.Controls
{
    /// <summary>
    /// Shows a pane's status message (see StatusMessageViewModel).
    /// </summary>
    public partial class StatusMessageControl : UserControl
    {
        public StatusMessageControl()
        {
            InitializeComponent();
        }
    }
}
