/*
 * Code-behind for the PCM top-panel plugin. It tracks the PcmPluginViewModel supplied as
 * DataContext, reports activation from it, toggles the point/range info mode and runs the date
 * dialog.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using BelreVo.Platform.Application.ICS.Application.Dialogs;

#pragma warning disable 1591

namespace BelreVo.Platform.Application.ICS.Application.Plugins.PcmPlugin
{
    public partial class PcmPlugin : TopPanelPlugin
    {
        private PcmPluginViewModel _viewModel;

        public PcmPlugin()
        {
            InitializeComponent();

            DataContextChanged += OnDataContextChange;
        }

        private void OnDataContextChange(object s, DependencyPropertyChangedEventArgs args)
        {
            // The as-cast leaves _viewModel null when the new context is not a PcmPluginViewModel,
            // which makes IsActivated report false.
            _viewModel = args.NewValue as PcmPluginViewModel;
        }

        public override void Dispose()
        {
        }

        public override bool IsActivated
        {
            get
            {
                return _viewModel != null && _viewModel.PcmActivated;
            }

            set
            {
                // Do nothing, PCM handles its own activation
            }
        }

        private void InfoTypeButton_Click(object sender, RoutedEventArgs e)
        {
            // Point switches to range, and any other mode, range included, switches to point.
            _viewModel.PcmMode =
                _viewModel.PcmMode == General.PcmPlugin.PcmMode.ABS_SINGLE_POINT
                ? General.PcmPlugin.PcmMode.ABS_SINGLE_RANGE
                : General.PcmPlugin.PcmMode.ABS_SINGLE_POINT;
        }

        private void DatesButton_Click(object sender, RoutedEventArgs e)
        {
            var context = _viewModel.BuildDateTimeDialogContext();
            var dlg = new DialogShell { DataContext = context };
            dlg.ShowDialog();

            // ShowDialog blocks until the dialog closes. The edited context goes back to the view
            // model only when the result is true, so a cancel or close discards it.
            if (dlg.DialogResult == true)
                _viewModel.OnDateWidgetClose(context);
        }
    }
}
