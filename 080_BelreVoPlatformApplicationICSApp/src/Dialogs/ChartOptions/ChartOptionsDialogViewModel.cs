using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions
{
    /// <summary>
    /// View model for chart options dialog
    /// </summary>
    public sealed class ChartOptionsDialogViewModel : ObservableBase, System.ComponentModel.IEditableObject, IDisposable
    {        
        /// <summary>
        /// The separator string in combo boxes. Value is "Separator".
        /// </summary>
        public const string SeparatorString = "Separator";
        private bool _isDisposed;
        private readonly IList<ITabViewModel> _tabs;

        
        /// <summary>
        /// Constructor. Called during run-time to create a new Chart Options Dialog instance.
        /// </summary>
        /// <param name="tabs">Options panels to be displayed on each tab.</param>
        /// <param name="selectedTab">The tab selected when the dialog first opens.</param>
        public ChartOptionsDialogViewModel(IEnumerable<ITabViewModel> tabs, ITabViewModel selectedTab)
        {
            // The tabs are copied into a private list, so later changes to the caller's sequence
            // do not alter which panels are edited or disposed.
            _tabs = new List<ITabViewModel>(tabs);
            // The selected tab is not checked against the tab list.
            SelectedTab = selectedTab;
        }

        /// <summary>
        /// Tabs in the chart option dialog
        /// </summary>
        public IEnumerable<ITabViewModel> Tabs  =>  _tabs;

        /// <summary>
        /// Gets/Sets the selected tab when the dialog is shown.
        /// </summary>
        public ITabViewModel SelectedTab { get; set; }

        /// <summary>
        /// Begin edit all options panels
        /// </summary>
        public void BeginEdit()
        {
            // Each edit call is forwarded to every tab so that all panels are committed or
            // cancelled as one unit.
            foreach (var tab in _tabs)
            {
                tab.BeginEdit();
            }
        }

        /// <summary>
        /// End edit all options panel's panel
        /// </summary>
        public void EndEdit() 
        {   
            foreach (var tab in _tabs)
            {
                tab.EndEdit();
            }
        }

        /// <summary>
        /// Cancel edit all options panels panel
        /// </summary>
        public void CancelEdit()
        {            
            foreach (var tab in _tabs)
            {
                tab.CancelEdit();
            }
        }

        /// <summary>
        /// Dispose items inside the tab if they are disposable
        /// </summary>
        public void Dispose()
        {
            // Dispose may be called more than once; only the first call disposes the tabs.
            if (_isDisposed)
            {
                return;
            }

            _isDisposed = true;
            // Only tabs that implement IDisposable are disposed; other tabs are left alone.
            foreach (var disposableView in _tabs.OfType<IDisposable>())
            {
                disposableView.Dispose();
            }
        }
    }
}
