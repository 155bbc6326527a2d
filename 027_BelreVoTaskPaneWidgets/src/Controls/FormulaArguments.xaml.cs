/*
 * Code-behind for a hostable control whose inner baseFormulaArguments element carries a typed view
 * model in its DataContext. Show hands that inner element, not this wrapper, to the inherited
 * Container with HostType.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Widgets.Controls
{
    /// <summary>
    /// Interaction logic for FormulaArguments.xaml
    /// </summary>
    public partial class FormulaArguments : ControlContainerHostableControl
    {
        public FormulaArguments()
        {
            // If InitializeComponent throws, the exception is logged and swallowed, so the
            // constructor still returns a control.
            try
            {
                InitializeComponent();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        internal FormulaArgumentsViewModel ViewModel
        {
            // The "as" cast yields null when no DataContext is set or it holds another type.
            get { return baseFormulaArguments.DataContext as FormulaArgumentsViewModel; }
            set { baseFormulaArguments.DataContext = value; }
        }

        internal void Show()
        {
            Container.Host(HostType, this.baseFormulaArguments);
        }
    }
}
