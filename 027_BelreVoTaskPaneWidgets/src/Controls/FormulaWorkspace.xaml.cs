/*
 * Code-behind for a hostable control that stores its typed view model in the DataContext of the
 * inner baseFormulaWorkspace element. Show passes that inner element, rather than this wrapper, to
 * the inherited Container along with HostType.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Widgets.Controls
{
    /// <summary>
    /// Interaction logic for FormulaWorkspace.xaml
    /// </summary>
    public partial class FormulaWorkspace : ControlContainerHostableControl
    {
        public FormulaWorkspace()
        {
            // A failing InitializeComponent is only logged through TPLogger, so construction
            // completes without rethrowing.
            try
            {
                InitializeComponent();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        internal FormulaWorkspaceViewModel ViewModel
        {
            // The getter returns null whenever the DataContext is unset or of another type.
            get { return baseFormulaWorkspace.DataContext as FormulaWorkspaceViewModel; }
            set { baseFormulaWorkspace.DataContext = value; }
        }

        internal void Show()
        {
            Container.Host(HostType, this.baseFormulaWorkspace);
        }
    }

}
