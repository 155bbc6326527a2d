/*
 * Listens on the messenger for chart-options and application-settings requests and opens the
 * matching modal dialog. On OK the dialog's edit is committed, and otherwise it is rolled back.
 * For chart options, the chart proxy is first initialized asynchronously and an annotations
 * library is built on the model side. Only then are the tab view models assembled and the dialog
 * shown on the UI. A single flag makes a second chart-options request be dropped while one is
 * pending or open. Settings requests go straight to the UI scheduler with no such guard.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Application.Dialogs.ApplicationSettings;
using BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions;
using BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions.AnnotationManager;
using BelreVo.Platform.Application.ICS.Application.Messages;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Perquency;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using GalaSoft.MvvmLight.Messaging;

namespace BelreVo.Platform.Application.ICS.Application.MessageManagers
{
    /// <summary>
    /// Exported as one shared instance, so the launch flag below is shared by every chart-options
    /// message it receives.
    /// </summary>
    [PartCreationPolicy(CreationPolicy.Shared)]
    [Export(typeof(IMessageManager))]
    public class ApplicationDialogManager : IMessageManager
    {
        private readonly IServiceProvider _provider;
        private readonly IApplicationWindow _applicationWindow;

        /// <summary>
        /// Set when a chart-options request is accepted. Cleared when the dialog closes or when the
        /// library task does not run to completion. A request that arrives while it is set is
        /// dropped, not queued.
        /// </summary>
        private bool _dialogAlreadyLaunched;

        [ImportingConstructor]
        public ApplicationDialogManager([UIServices] IServiceProvider provider)
        {
            _provider = provider;
            _applicationWindow = _provider.GetServiceOrThrow<IApplicationWindow>();

            // Both registrations happen at construction, and the ProcessMessage overload is picked
            // by message type.
            var messenger = provider.GetServiceOrThrow<IMessenger>();
            messenger.Register<ChartOptionsDialogMessage>(this, ProcessMessage);
            messenger.Register<ApplicationSettingsDialogMessage>(this, ProcessMessage);
        }

        /// <summary>
        /// Builds the tab list from the chart type. Price charts get date and Y-axis tabs plus
        /// optional currency, annotation, line-label and intraday tabs. Spread charts get the same
        /// minus currency and intraday. Yield curves get only the optional line-label tab, so their
        /// list can be empty. Any other type throws.
        /// </summary>
        private IEnumerable<ITabViewModel> GenerateTabViewModels(ChartProxy proxy, AnnotationsLibrary annotationLibrary)
        {
            switch (proxy.ChartType)
            {
                case ChartType.PRICE:
                    var newTabs = new List<ITabViewModel>();
                    newTabs.Add(new DateTabViewModel(proxy, _provider));
                    newTabs.Add(new YAxisTabViewModel(proxy, _provider));

                    if (proxy.ChartTypeBehavior.CanChangeCurrency)
                    {
                        newTabs.Add(new CurrencyTabViewModel((PriceChartProxy)proxy, _provider));
                    }

                    if (FrequencyUtils.SupportsAnnotations(proxy.Frequency))
                    {
                        newTabs.Add(new AnnotationLibraryViewModel(annotationLibrary, proxy, _provider));
                    }

                    if (proxy.ChartTypeBehavior.CanChangeEndOfLineLabels)
                    {
                        newTabs.Add(new LineLabelsViewModel(proxy, _provider));
                    }

                    if (proxy.ChartTypeBehavior.SupportedFrequencyType == FrequencyType.Intraday)
                    {
                        newTabs.Add(new IntradayOptionsTabViewModel(proxy, _provider));
                    }

                    return newTabs;
                case ChartType.SPREAD:
                    var newAreaTabs = new List<ITabViewModel>();
                    newAreaTabs.Add(new DateTabViewModel(proxy, _provider));
                    newAreaTabs.Add(new YAxisTabViewModel(proxy, _provider));

                    if (FrequencyUtils.SupportsAnnotations(proxy.Frequency))
                    {
                        newAreaTabs.Add(new AnnotationLibraryViewModel(annotationLibrary, proxy, _provider));
                    }

                    if (proxy.ChartTypeBehavior.CanChangeEndOfLineLabels)
                    {
                        newAreaTabs.Add(new LineLabelsViewModel(proxy, _provider));
                    }

                    return newAreaTabs;
                case ChartType.YIELD_CURVE:
                    var newDataTabs = new List<ITabViewModel>();
                    if (proxy.ChartTypeBehavior.CanChangeEndOfLineLabels)
                    {
                        newDataTabs.Add(new LineLabelsViewModel(proxy, _provider));
                    }
                    return newDataTabs;
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        /// <summary>
        /// Shows the dialog with an initial tab picked by testing each tab's runtime type against
        /// the predicate. The view model is disposed once the dialog has closed and the edit is
        /// settled.
        /// </summary>
        private void LaunchChartOptionsDialog(IEnumerable<ITabViewModel> tabs, Func<Type, bool> selectedTabPredicate)
        {
            var newTabs = tabs.ToList();
            // Example: a predicate matching typeof(CurrencyTabViewModel) selects that tab if it
            // was generated. If nothing matches, the first tab is used, which is the date tab for
            // price and spread charts. An empty list makes First() throw.
            var selectedTab = newTabs.Where(n => selectedTabPredicate(n.GetType())).FirstOrDefault() ?? newTabs.First();

            using (var vm = new ChartOptionsDialogViewModel(newTabs, selectedTab))
            {
                var dialog = new ChartOptionsDialog(vm);
                _applicationWindow.ReparentWindow(dialog);

                // The edit is opened before showing, so both EndEdit and CancelEdit below have an
                // open edit to close.
                vm.BeginEdit();

                var coordinator = _provider.GetServiceOrThrow<ICoordinator>();

                bool? result = null;
                // Only the blocking ShowDialog call runs inside the reentrancy scope. The scope
                // ends before the result is applied.
                using (coordinator.AllowUIReentrancy())
                {
                    result = dialog.ShowDialog();
                }

                // A null or false result, meaning the dialog was closed without OK, takes the
                // CancelEdit branch.
                if (result.HasValue && result.Value)
                {
                    try
                    {
                        vm.EndEdit();
                    }
                    catch (ArgumentException)
                    {
                        // An ArgumentException while committing is swallowed and the edit is
                        // rolled back instead.
                        vm.CancelEdit();
                    }
                }
                else
                {
                    vm.CancelEdit();
                }
            }
        }

        private void ProcessMessage(ChartOptionsDialogMessage message)
        {
            // Jump through hoops to remove the nullable warning.
            var proxy = message.ChartProxy;
            // A message without a proxy, or one arriving while a dialog is pending or open, is
            // ignored.
            if (proxy == null || _dialogAlreadyLaunched)
            {
                return;
            }

            // Set before any asynchronous work, so a second message arriving during initialization
            // is already rejected.
            _dialogAlreadyLaunched = true;
            var coordinator = _provider.GetServiceOrThrow<ICoordinator>();

            // Start pulling a copy of the annotation library from the wrapper.
            var wrapper = _provider.GetServiceOrThrow<IChartWrapper>();
            var task = proxy.EnsureInitializedAsync();

            // The library is built on the model side only when initialization completed; on fault
            // or cancel the dialog never opens and the flag is cleared by the continuation below.
            var libTask = coordinator.ContinueOnModel(task, () => new AnnotationsLibrary(wrapper, proxy, _provider), TaskContinuationOptions.OnlyOnRanToCompletion);
            // Without this continuation, a failed or cancelled initialization would leave the flag
            // set and block every later chart-options request.
            libTask.ContinueWith(t => { _dialogAlreadyLaunched = false; }, TaskContinuationOptions.NotOnRanToCompletion);

            // Defer the launch until both have completed.
            coordinator.ContinueOnUI(libTask, annotationsLibrary =>
            {
                // Runs only when the library was built. The finally clears the flag even if tab
                // generation or the dialog throws.
                try
                {
                    var newTabs = GenerateTabViewModels(proxy, annotationsLibrary);
                    LaunchChartOptionsDialog(newTabs, message.TabPredicate);
                }
                finally
                {
                    _dialogAlreadyLaunched = false;
                }
            }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        private void ProcessMessage(ApplicationSettingsDialogMessage message)
        {
            // Unlike the chart path, the view model enters edit mode before the dialog is
            // constructed, and it is not disposed afterwards.
            _provider.GetServiceOrThrow<ICoordinator>().ScheduleOnUI(() =>
            {
                var vm = new ApplicationSettingsViewModel(message.EngineProxy.StateWrapper, message.SelectedTab, message.EngineProxy.GetApplicationOptionsCallback(), _provider);
                vm.BeginEdit();
                var dialog = new ApplicationSettingsDialog(vm);
                _applicationWindow.ReparentWindow(dialog);

                var result = dialog.ShowDialog();
                // Same commit-or-cancel rule as the chart dialog, but an exception from EndEdit is
                // not caught here.
                if (result.HasValue && result.Value)
                {
                    vm.EndEdit();
                }
                else
                {
                    vm.CancelEdit();
                }
            }, TaskCreationOptions.None);
        }
    }
}
