/*
 * Code-behind for another WPF user control whose constructor just loads the layout declared in
 * XAML.
 */
using System.Windows.Controls;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    /// <summary>
    /// Interaction logic for FormulaInformationControl.xaml
    /// </summary>
    public partial class FormulaInformationControl : UserControl
    {
        public FormulaInformationControl()
        {
            InitializeComponent();
        }
    }

}
