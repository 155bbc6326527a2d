/*
 * Word edit-tab control that inherits the edit-pane behaviour and creates a
 * WordEditControlViewModel.
 */
using System;
using System.Windows;
using System.Windows.Controls;


using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Panes.Detail;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.Utilities.Office;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// Interaction logic for WordEditControl.xaml
    /// </summary>
    public partial class WordEditControl : EditControlBase
    {
        public WordEditControl()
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

        /// <summary>
        /// Overrides the insert factory directly, so CreateEditControlViewModel is not used for
        /// this control.
        /// </summary>
        protected override InsertControlViewModelBase CreateInsertControlViewModel()
        {
            return WordEditControlViewModel.Create();
        }

        public override void OnPaneActiveChanged()
        {
            // The context refresh is forced before the base handler updates the view model's
            // enabled and monitor-suspended state.
            Globals.ContextManager.ForceContextRefresh();
            base.OnPaneActiveChanged();
        }
    }
}
