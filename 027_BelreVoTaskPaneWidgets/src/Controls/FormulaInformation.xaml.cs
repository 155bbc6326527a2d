/*
 * A formula information widget whose view model is stored as the DataContext of the inner
 * baseFormulaInformation element, not of the control itself. Show hands that inner element to the
 * ControlContainer, which places it according to HostType.
 */
using System;
using System.Windows.Controls;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Widgets.Controls
{
    /// <summary>
    /// Interaction logic for FormulaInformation.xaml
    /// </summary>
    public partial class FormulaInformation : ControlContainerHostableControl
    {
        internal FormulaInformationViewModel ViewModel
        {
            get { return this.baseFormulaInformation.DataContext as FormulaInformationViewModel; }
            set { this.baseFormulaInformation.DataContext = value; }
        }

        public FormulaInformation()
        {
            // Failures while loading the XAML are logged and not rethrown, so construction always
            // returns a control.
            try
            {
                InitializeComponent();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        internal void Show()
        {
            // WidgetController calls this only from its Initialized handler, after the view models
            // are bound.
            Container.Host(HostType, baseFormulaInformation);
        }
    }
}
