/*
 * Code-behind for a hostable control that keeps a typed view model in the inner baseFormulaList's
 * DataContext and passes that inner element to the inherited Container on Show.
 */
using System.Windows.Controls;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Widgets.Controls
{
    /// <summary>
    /// Interaction logic for FormulaList.xaml
    /// </summary>
    public partial class FormulaList : ControlContainerHostableControl
    {
        public FormulaList()
        {
            // Unlike the sibling controls, a failure here propagates to the caller.
            InitializeComponent();
        }

        internal FormulaListViewModel ViewModel
        {
            get { return baseFormulaList.DataContext as FormulaListViewModel; }
            set { baseFormulaList.DataContext = value; }
        }

        internal void Show()
        {
            Container.Host(HostType, this.baseFormulaList);
        }
    }
}
