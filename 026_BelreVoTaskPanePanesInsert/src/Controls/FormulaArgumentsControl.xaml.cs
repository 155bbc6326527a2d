/*
 * Code-behind for a WPF user control; its constructor only builds the layout declared in the XAML.
 */
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    /// <summary>
    /// Interaction logic for FormulaArgumentsControl.xaml
    /// </summary>
    public partial class FormulaArgumentsControl : UserControl
    {
        public FormulaArgumentsControl()
        {
            InitializeComponent();
        }
    }
}
