/*
 * Hosts the Pitchly pane inside the task pane. It builds the sidebar view model from a COM-created
 * Pitchly view model, a COI-backed expansion service and a progress meter, and binds that view
 * model as DataContext. The browser is created on first load and handed to the view model's
 * configure command, and deselecting the pane restores the sidebar's original width.
 */
using System;
using System.Windows;
using BelreVo.Platform.Browser;
using BelreVo.TaskPane.RalroMex;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Pitchly.Services;
using BelreVo.Utilities.OfficeProgressMeter;

namespace BelreVo.TaskPane.Panes.Pitchly
{
    public partial class PitchlySidebarControl : HostableControl
    {
        private BrowserControl _pitchlyBrowserControl;
        private readonly PitchlySidebarViewModel _viewModel;

        public override string ID => Globals.Constants.TabIdPitchly;

        public override string DisplayName => Globals.Constants.TabDisplayNamePitchly;

        public PitchlySidebarControl()
        {
            InitializeComponent();

            var pitchlyViewModel = ((IDmPresLinkPptIGlobal)new DMCOMOffice()).CreatePitchlyControlViewModel();
            _viewModel = new PitchlySidebarViewModel(pitchlyViewModel,
                new CoiSidebarExpansionService(Globals.CoiDirector), new ProgressMeter());

            DataContext = _viewModel;
        }

        /// <summary>
        /// Runs after the base updates PaneSelected. Losing selection undoes any expansion, and any
        /// failure is logged rather than passed to the host.
        /// </summary>
        public override void OnPaneSelectedChanged()
        {
            try
            {
                base.OnPaneSelectedChanged();

                if (_viewModel == null)
                {
                    return;
                }

                if (!PaneSelected)
                {
                    _viewModel.RestoreOriginalSidebarWidthCommand.Execute(null);
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        /// <summary>
        /// Loaded can fire again when the control re-enters the visual tree, so the null check
        /// keeps a single browser instance.
        /// </summary>
        private void PitchlySidebarControl_OnLoaded(object sender, RoutedEventArgs e)
        {
            if (_pitchlyBrowserControl != null)
            {
                return;
            }

            _pitchlyBrowserControl = new BrowserControl();
            MainDockPanel.Children.Add(_pitchlyBrowserControl);

            _viewModel.ConfigureBrowserCommand.Execute(_pitchlyBrowserControl);
        }
    }
}
