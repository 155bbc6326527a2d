/*
 * Code-behind whose only logic is loading the XAML-defined content in the constructor.
 */
using System.Windows.Controls;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    /// <summary>
    /// Interaction logic for ModeStatusControl.xaml
    /// </summary>
    public partial class ModeStatusControl : UserControl
    {
        public ModeStatusControl()
        {
            InitializeComponent();
        }
    }
}
