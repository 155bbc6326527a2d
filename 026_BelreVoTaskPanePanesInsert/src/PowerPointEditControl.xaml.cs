/*
 * Edit-tab controls that keep a view model in step with the pane's state. EditControlBase supplies
 * the tab's ID and name and builds its view model through CreateEditControlViewModel. When the
 * pane is selected, it registers the view model with the context manager, forces a context refresh
 * and starts editing the current formula; when deselected, it unregisters. Changes to the pane's
 * enabled and active state are copied onto the view model. PowerPointEditControl runs that base
 * work first, then registers its own context selector and shows or hides the selector's panel.
 */
using System;
using System.Windows;

using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Panes.Insert.Controls;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// Interaction logic for PowerPointEditControl.xaml
    /// </summary>
    public partial class PowerPointEditControl : EditControlBase
    {
        public PowerPointEditControl()
        {
            try
            {
                InitializeComponent();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public override void OnPaneSelectedChanged()
        {
            base.OnPaneSelectedChanged();

            if (this.PaneSelected)
            {
                // After registering, the collection selection is announced and the current context
                // is pushed to this selector alone, so it shows the context at once instead of
                // waiting for the next change.
                this.ContextSelector.Register(Globals.ContextManager);
                ((ContextCollectionManagerBase)Globals.ContextManager).AlertContextCollectionSelection();
                Globals.ContextManager.AlertContextChanged(new System.Collections.Generic.List<IContextChangedHandler>() { this.ContextSelector });
            }
            else
            {
                this.ContextSelector.Unregister(Globals.ContextManager);
            }
        }
        public override void OnPaneActiveChanged()
        {
            base.OnPaneActiveChanged();

            if (this.PaneActive)
            {
                // The selector follows pane activity, while its registration follows pane
                // selection.
                this.ContextSelector.Activate();
            }
            else
            {
                this.ContextSelector.Deactivate();
            }
        }

        protected override EditControlViewModelBase CreateEditControlViewModel()
        {
            return PowerPointEditControlViewModel.Create();
        }

        private void PowerPointContextSelector_LoadToRegion(object sender, EventArgs e)
        {
            // The selector's panel is visible only while the selector is loaded into a region.
            this.ContextSelectorPanel.Visibility = Visibility.Visible;
        }

        private void PowerPointContextSelector_UnloadFromRegion(object sender, EventArgs e)
        {
            this.ContextSelectorPanel.Visibility = Visibility.Collapsed;
        }
    }

    public class EditControlBase : InsertControlBase
    {
        /// <summary>
        /// Every edit control shares this tab ID and display name, taken from the global constants.
        /// </summary>
        public override string ID
        {
            get
            {
                return BelreVo.TaskPane.Lib.Globals.Constants.TabIdEdit;
            }
        }

        public override string DisplayName
        {
            get
            {
                return BelreVo.TaskPane.Lib.Globals.Constants.TabDisplayNameEdit;
            }
        }

        /// <summary>
        /// Provides the ViewModel used for Inserting formulas of the
        /// respective data types.
        /// </summary>
        protected virtual EditControlViewModelBase CreateEditControlViewModel()
        {
            return null;
        }

        /// <summary>
        /// Routes the insert-control factory to the edit factory, so subclasses override
        /// CreateEditControlViewModel; the default here returns null.
        /// </summary>
        protected override InsertControlViewModelBase CreateInsertControlViewModel()
        {
            return CreateEditControlViewModel();
        }

        public override void OnPaneSelectedChanged()
        {
            try
            {
                base.OnPaneSelectedChanged();

                // If DataContext is not an EditControlViewModelBase, including when it is null,
                // only the base call takes effect.
                var vm = DataContext as EditControlViewModelBase;
                if (null != vm)
                {
                    if (this.PaneSelected)
                    {
                        // Registration comes before the forced refresh and the collection alert,
                        // so the view model is already registered when they fire.
                        vm.RegisterWithContextManager();
                        Globals.ContextManager.ForceContextRefresh();

                        var manager = Globals.ContextManager as ContextCollectionManagerBase;
                        if (null != manager)
                        {
                            manager.AlertContextCollectionSelection();
                        }
                    }
                    else
                    {
                        vm.UnregisterWithContextManager();
                    }
                    // The current formula is opened for editing only when the pane is both
                    // selected and enabled.
                    if (this.PaneSelected && this.PaneEnabled)
                    {
                        vm.EditCurrentFormula(false);
                    }
                }
            }
            catch (Exception ex)
            {
                // Exceptions are logged and swallowed, so they never reach the pane host.
                TPLogger.Error(ex);
            }
        }

        public override void OnPaneEnabledChanged()
        {
            try
            {
                base.OnPaneEnabledChanged();

                var vm = DataContext as EditControlViewModelBase;
                if (null != vm)
                {
                    vm.IsEnabled = this.PaneEnabled;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        public override void OnPaneActiveChanged()
        {
            try
            {
                base.OnPaneActiveChanged();

                var vm = DataContext as EditControlViewModelBase;
                if (null != vm)
                {
                    // IsEnabled is refreshed here as well, and the Office monitor is suspended
                    // exactly while the pane is active.
                    vm.IsEnabled = this.PaneEnabled;
                    vm.IsOfficeMonitorSuspended = this.PaneActive;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
    }
}
