/*
 * Base control for the Insert pane: on first selection it creates its view model through an
 * overridable factory and stores it as the DataContext, then relays pane state changes to it.
 * Activation calls Activate or Deactivate, and the enabled state drives highlight suspension.
 * Selection while enabled refreshes the search list and attaches the formula-list and
 * connection-status listeners, which are removed in any other state. Every handler except the
 * activation one logs exceptions instead of letting them escape, and disposal also disposes the
 * view model.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert
{
    using System;
    using System.ComponentModel;

    using BelreVo.TaskPane.Panes.Insert.Properties;

    [DesignerCategory("Code")]
    public class InsertControlBase : HostableControl
    {
        public InsertControlBase()
        {
            try
            {
                // Sets the resource culture from the sidebar language so that localized strings
                // match it; a failure is logged and construction continues.
                Properties.Resources.Culture = SidebarSettings.Language;
            }
            catch (Exception err)
            {
                TPLogger.Error(err);
            }
        }

        protected virtual InsertControlViewModelBase CreateInsertControlViewModel()
        {
            // The base returns null, which leaves DataContext without a view model, so every relay
            // below does nothing until a subclass overrides this.
            return null;
        }

        public override string ID
        {
            get
            {
                return Globals.Constants.TabIdInsert;
            }
        }

        public override string DisplayName
        {
            get
            {
                return Globals.Constants.TabDisplayNameInsert;
            }
        }

        protected override void Dispose(bool disposing)
        {
            try
            {
                // Only a real dispose disposes the view model; base disposal runs afterward in the
                // same try, so it is skipped if the view model's Dispose throws.
                if (disposing && this.DataContext is InsertControlViewModelBase)
                {
                    ((InsertControlViewModelBase)this.DataContext).Dispose();
                }
                base.Dispose(disposing);
            }
            catch (Exception err)
            {
                TPLogger.Error(err);
            }
        }
        public override void OnPaneFirstSelected()
        {
            base.OnPaneFirstSelected();
            try
            {
                InsertControlViewModelBase icvm = this.CreateInsertControlViewModel();
                // Each call stores a newly created view model, replacing whatever DataContext held
                // before.
                this.DataContext = icvm;
            }
            catch (Exception err)
            {
                TPLogger.Error(err);
            }
        }

        public override void OnPaneActiveChanged()
        {
            base.OnPaneActiveChanged();
            InsertControlViewModelBase icvm = this.DataContext as InsertControlViewModelBase;
            if (icvm != null)
            {
                if (this.PaneActive)
                {
                    icvm.Activate();
                }
                else
                {
                    icvm.Deactivate();
                }
            }
        }

        public override void OnPaneEnabledChanged()
        {
            try
            {
                base.OnPaneEnabledChanged();
                InsertControlViewModelBase icvm = this.DataContext as InsertControlViewModelBase;
                if (icvm != null)
                {
                    // Highlighting is suspended while the pane is disabled and resumes when it is
                    // enabled again.
                    icvm.SuspendHighlight = !this.PaneEnabled;
                }
            }
            catch (Exception err)
            {
                TPLogger.Error(err);
            }
        }
        public override void OnPaneSelectedChanged()
        {
            try
            {
                base.OnPaneSelectedChanged();

                InsertControlViewModelBase icvm = this.DataContext as InsertControlViewModelBase;
                if (icvm != null)
                {
                    // Listeners are attached only when the pane is both selected and enabled; any
                    // other combination, including selected but disabled, detaches them.
                    if (this.PaneSelected && this.PaneEnabled)
                    {
                        icvm.UpdateSearchList();
                        icvm.FormulaListViewModel.SetupEventListeners();
                        icvm.AddConnectionStatusEventListener(true);

                    }
                    else
                    {
                        icvm.FormulaListViewModel.RemoveEventListeners();
                        icvm.RemoveConnectionStatusEventListener();
                    }
                }
            }
            catch (Exception err)
            {
                TPLogger.Error(err);
            }
        }
    }
}
