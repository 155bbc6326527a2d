/*
 * Code-behind for the chart labels pane that tracks its view model and opens the advanced labels
 * dialog on a click. The pane view model supplies both the dialog's view model and the services
 * used to reparent the dialog shell. The dialog is shown modally, and its view model's events are
 * unhooked once it closes.
 */
namespace BelreVo.Platform.Application.ICS.Application.Panes.ChartLabels
{
    using System.Windows;
    using System.Windows.Controls;
    using BelreVo.Platform.Application.ICS.Application.ChartLabels.AdvancedLabelsDialog;
    using Dialogs;
    using Infrastructure;
    using Services;
    using Core;

    /// <summary>
    /// Interaction logic for ChartLabelsPaneView.xaml
    /// </summary>
    [ViewFor(typeof(ChartLabelsPaneViewModel))]
    public partial class ChartLabelsPaneView : UserControl
    {
        /// <summary>
        /// Set on each data context change; stays null when the new context is not a
        /// ChartLabelsPaneViewModel.
        /// </summary>
        private ChartLabelsPaneViewModel _viewModel;

        /// <summary>
        /// Constructor for ChartLabelsPaneView
        /// </summary>
        public ChartLabelsPaneView()
        {
            InitializeComponent();

            DataContextChanged += DataContextChangedEventHandler;
        }

        /// <summary>
        /// Keeps track of the view model when the data context changes.
        /// </summary>
        private void DataContextChangedEventHandler(object sender, DependencyPropertyChangedEventArgs args)
        {
            _viewModel = args.NewValue as ChartLabelsPaneViewModel;
        }

        private void OpenAdvancedLabelsDialog_Click(object sender, RoutedEventArgs args)
        {
            if (_viewModel == null)
            {
                // Without a view model there is nothing to build the dialog from, so the click is
                // ignored.
                return;
            }

            AdvancedLabelsDialogViewModel advancedLabelsDialogViewModel = _viewModel.GetAdvancedLabelsDialogVM();

            DialogShell dialogShell = new DialogShell()
            {
                DataContext = advancedLabelsDialogViewModel
            };

            _viewModel.GetServices().GetServiceOrThrow<IApplicationWindow>().ReparentWindow(dialogShell);

            dialogShell.ShowDialog();

            // Runs only after the modal ShowDialog call returns.
            advancedLabelsDialogViewModel.UnhookEvents();
        }
    }
}
