using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;

using BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;

using model = BelreVo.Platform.Application.ICS.Model;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ApplicationSettings
{
    /// <summary>
    /// view model for application settings dialog
    /// </summary>
    public class ApplicationSettingsViewModel : IEditableObject
    {
        /// <summary>
        /// Collection of view models for the application settings tabs
        /// </summary>
        private readonly IList<ITabViewModel> _tabs;

        /// <summary>
        /// wrapper for application state
        /// </summary>
        private readonly ControllerStateWrapper _stateWrapper;

        /// <summary>
        /// application info object
        /// </summary>
        private readonly ApplicationOptionsInfo _appInfo;
        /// <summary>
        /// Required: EndEdit invokes it without a null check.
        /// </summary>
        private readonly Action<ApplicationOptionsInfo> _applicationInfoCallback;

        /// <summary>
        /// The collection of tabs
        /// </summary>
        public IEnumerable<ITabViewModel> Tabs => _tabs;

        /// <summary>
        /// The tab that should be selected
        /// </summary>
        public ITabViewModel SelectedTab { get; set; }

        /// <summary>
        /// initializes a new instance of <see cref="ApplicationSettingsViewModel"/>
        /// </summary>
        /// <param name="stateWrapper">wrapper for application state</param>
        /// <param name="selectedTab">the view model that should be selected</param>
        /// <param name="applicationInfoCallback">receives the application options once the edit is ended</param>
        /// <param name="provider">service provider passed to the tabs</param>
        public ApplicationSettingsViewModel(ControllerStateWrapper stateWrapper, Type selectedTab, Action<ApplicationOptionsInfo> applicationInfoCallback, IServiceProvider provider)
        {
            _applicationInfoCallback = applicationInfoCallback;
            _stateWrapper = stateWrapper;
            _appInfo = new ApplicationOptionsInfo();

            // The first three tabs share the same _appInfo instance, so their edits are what the
            // callback later receives; the print and export tab writes only through the state
            // wrapper.
            _tabs = new List<ITabViewModel>
            {
                new DisplayAndSystemTabViewModel(_stateWrapper, provider, _appInfo),
                new IndicatorParametersTabViewModel(_stateWrapper, _appInfo),
                new PriceOptionsTabViewModel(_stateWrapper, _appInfo),
                new PrintExportTabViewModel(provider, _stateWrapper)
            };

            // SingleOrDefault returns null when no tab has exactly the requested type, and throws
            // if two tabs share that type; each tab type appears once in the list above.
            var tab = _tabs.Where(n => n.GetType() == selectedTab).SingleOrDefault();

            // A null or unmatched selectedTab falls back to the first tab, the display and system
            // tab, so SelectedTab is never null.
            SelectedTab = tab ?? _tabs.First();
        }

        /// <summary>
        /// Begin the edit process
        /// </summary>
        public void BeginEdit()
        {
            foreach (ITabViewModel tab in _tabs)
            {
                tab.BeginEdit();
            }
        }

        /// <summary>
        /// End the edit process
        /// </summary>
        public void EndEdit()
        {
            // Every tab must end its edit before the state is saved, or the saved state would lack
            // that tab's changes.
            foreach (ITabViewModel tab in _tabs)
            {
                tab.EndEdit();
            }

            new model.StateManager().SaveApplicationState(_stateWrapper.State);

            // The callback runs only after saving; if saving throws, the caller never gets the
            // options.
            _applicationInfoCallback.Invoke(_appInfo);
        }

        /// <summary>
        /// Cancels the edit process
        /// </summary>
        public void CancelEdit()
        {
            // Cancelling neither saves the state nor invokes the callback.
            foreach (ITabViewModel tab in _tabs)
            {
                tab.CancelEdit();
            }
        }
    }
}
