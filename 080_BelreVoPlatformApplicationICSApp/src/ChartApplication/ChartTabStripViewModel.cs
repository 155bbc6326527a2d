/*
 * Presents the chart tab service's tabs to the UI and sends tab actions back to that service. The
 * constructor's bindings keep IsVisible, Tabs and ActiveTab following the service's Tabs state,
 * and each service tab is wrapped in a ChartTabViewModel. Commands never change this state
 * directly: they call the tab service, and the bindings bring the result back. When ActiveTab
 * changes, the chart document for that tab is opened. Tab creation, activation and the overall
 * switch are timed on one shared logger.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Logging;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Application.TDI;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Core.Services;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.DocumentsManager;
using BelreVo.Platform.Presentation;
using LoggingConstants = BelreVo.Platform.Application.ICS.Application.Logging.LoggingConstants;
using BelreVo.Platform.Application.ICS.Model.Documents;

namespace BelreVo.Platform.Application.ICS.Application.ChartApplication
{
    /// <summary/>
    public class ChartTabStripViewModel : ObservableBase
    {
        private readonly ICoordinator _coordinator;
        private readonly IChartTabService _tabService;
        private readonly IChartsServices _chartService;
        private readonly IDialogServices _dialogService;
        private readonly ILoggingService _loggerService;
        /// <summary>
        /// Only its UIEnabled flag is read, and it gates just the previous/next cycling methods.
        /// </summary>
        private readonly BindableInstancePropertiesService _bindableInstancePropertiesService;
        private bool _isVisible;
        /// <summary>
        /// Assigned once in the constructor from the service binding and not reassigned afterwards.
        /// Its membership drives the can-execute state of the activate and delete commands.
        /// </summary>
        private BoundCollection<ChartTabViewModel> _tabs;
        private ChartTabViewModel _activeTab;

        private readonly StrongRelayCommand<ChartTabViewModel> _activateTabCommand;
        private readonly StrongRelayCommand _createTabCommand;
        private readonly StrongRelayCommand<ChartTabViewModel> _deleteTabCommand;
        private readonly StrongRelayCommand<TabMovedEventArgs> _moveTabCommand;
        private readonly StrongRelayCommand _activatePreviousTabCommand;
        private readonly StrongRelayCommand _activateNextTabCommand;

        /// <summary/>
        public bool IsVisible
        {
            get { return _isVisible; }
            private set { SetProperty(ref _isVisible, value); }
        }

        /// <summary/>
        public BoundCollection<ChartTabViewModel> Tabs
        {
            get { return _tabs; }
        }

        /// <summary/>
        public ChartTabViewModel ActiveTab
        {
            get { return _activeTab; }
            private set { SetProperty(ref _activeTab, value); }
        }

        /// <summary/>
        public ICommand ActivateTabCommand
        {
            get { return _activateTabCommand; }
        }

        /// <summary/>
        public ICommand CreateTabCommand
        {
            get { return _createTabCommand; }
        }

        /// <summary/>
        public ICommand DeleteTabCommand
        {
            get { return _deleteTabCommand; }
        }

        /// <summary/>
        public ICommand MoveTabCommand
        {
            get { return _moveTabCommand; }
        }

        /// <summary/>
        public ICommand ActivatePreviousTabCommand
        {
            get { return _activatePreviousTabCommand; }
        }

        /// <summary/>
        public ICommand ActivateNextTabCommand
        {
            get { return _activateNextTabCommand; }
        }

        /// <summary/>
        public ChartTabStripViewModel(IServiceProvider serviceProvider)
        {
            Contract.Requires(serviceProvider != null);

            _coordinator = serviceProvider.GetServiceOrThrow<ICoordinator>();
            _tabService = serviceProvider.GetServiceOrThrow<IChartTabService>();
            _chartService = serviceProvider.GetServiceOrThrow<IChartsServices>();
            _dialogService = serviceProvider.GetServiceOrThrow<IDialogServices>();
            _bindableInstancePropertiesService = serviceProvider.GetServiceOrThrow<BindableInstancePropertiesService>();
            _loggerService = serviceProvider.GetServiceOrThrow<ILoggingService>();

            _tabService.Tabs.Bind(t => t.IsVisible, v => IsVisible = v, true);

            // Each IChartTab in the service is wrapped through CreateTabViewModel, so indexes in
            // Tabs line up with the service's tab order. MoveTab and the cycling methods rely on
            // this.
            _tabs = _tabService.Tabs.Bind((IChartTab t) => CreateTabViewModel(t));
            // Must come after _tabs is assigned, because the lambda searches _tabs.
            _tabService.Tabs.Bind(t => t.Active, a =>
            {
                // The active tab's wrapper is found by comparing vm.Tab with the service's active
                // tab. SingleOrDefault yields null when no wrapper matches, and it throws if two
                // wrappers hold the same tab.
                ActiveTab = _tabs.SingleOrDefault(vm => vm.Tab == a);
            }, true);

            _activateTabCommand = new StrongRelayCommand<ChartTabViewModel>(ActivateTab, CanActivateTab);
            _createTabCommand = new StrongRelayCommand(CreateTab);
            _deleteTabCommand = new StrongRelayCommand<ChartTabViewModel>(DeleteTab, CanDeleteTab);
            _moveTabCommand = new StrongRelayCommand<TabMovedEventArgs>(MoveTab);
            _activatePreviousTabCommand = new StrongRelayCommand(ActivatePreviousTab);
            _activateNextTabCommand = new StrongRelayCommand(ActivateNextTab);

            // Both can-execute checks call Tabs.Contains, so any add or remove must make the UI
            // query them again.
            _tabs.CollectionChanged += (s, e) =>
            {
                _activateTabCommand.RaiseCanExecuteChanged();
                _deleteTabCommand.RaiseCanExecuteChanged();
            };

            // Reacting to ActiveTab here, and not in ActivateTab, means any activation coming from
            // the service also opens its document.
            this.Bind(x => x.ActiveTab, t => OnActiveTabChanged(t), false);
        }

        private ChartTabViewModel CreateTabViewModel(IChartTab tab)
        {
            Contract.Requires(tab != null);

            return new ChartTabViewModel(_coordinator, _chartService, _dialogService, _tabService, tab);
        }

        private bool CanActivateTab(ChartTabViewModel tabViewModel)
        {
            // A view model that has already left the strip disables the command instead of
            // reaching the contract in ActivateTab.
            return tabViewModel != null && Tabs.Contains(tabViewModel);
        }

        /// <summary/>
        public void ActivateTab(ChartTabViewModel tabViewModel)
        {
            Contract.Requires(tabViewModel != null);
            Contract.Requires(Tabs.Contains(tabViewModel));

            // Only the service is told to activate the tab. ActiveTab is updated later by the
            // binding on the service's Active value.
            GetTabSwitchLogger().TimeAction(LoggingConstants.ActivateTab, () => _tabService.Activate(tabViewModel.Tab));
        }

        /// <summary/>
        public void ActivatePreviousTab()
        {
            // Keyboard-style cycling does nothing while the UI is disabled.
            if (!_bindableInstancePropertiesService.UIEnabled)
            {
                return;
            }

            // With zero or one tab, there is no other tab to move to.
            if (Tabs.Count < 2)
            {
                return;
            }

            // With three tabs and the active one at index 0, this gives -1, which wraps to 2. If
            // ActiveTab is null, IndexOf returns -1, so the index is -2 and it wraps to the last
            // tab.
            int index = Tabs.IndexOf(ActiveTab) - 1;
            if (index < 0)
            {
                index = Tabs.Count - 1;
            }
            ActivateTab(Tabs[index]);
        }

        /// <summary/>
        public void ActivateNextTab()
        {
            if (!_bindableInstancePropertiesService.UIEnabled)
            {
                return;
            }

            if (Tabs.Count < 2)
            {
                return;
            }

            // With three tabs and the active one at index 2, this gives 3, which wraps to 0. If
            // ActiveTab is null, IndexOf gives -1, so the index is 0 and the first tab is chosen.
            int index = Tabs.IndexOf(ActiveTab) + 1;
            if (index >= Tabs.Count)
            {
                index = 0;
            }
            ActivateTab(Tabs[index]);
        }

        private void OnActiveTabChanged([SuppressMessage("OLD RULE", "CC0018:AvoidUnusedMethodParameters", Justification = "Justification for temporarily suppressing the problem, hiding it from the report."), SuppressMessage("OLD RULE", "CC0060:DisposableFieldsShouldBeDisposed", Justification = "Justification for temporarily suppressing the problem, hiding it from the report.")] ChartTabViewModel tabViewModel)
        {
            // ActiveTab is null when the service has no matching active tab; in that case no
            // document is opened.
            if (tabViewModel != null)
            {
                ChartDocumentFilePath path = ChartTab.TabToChartDocumentFilePath(tabViewModel.Tab);
                // The open task is timed and the logger is flushed, so this entry records the
                // whole switch as seen by the document service.
                GetTabSwitchLogger().TimeTaskAndFlush(LoggingConstants.OverallTime, () => _chartService.OpenDocumentAsync(path, OpenDocumentOptions.None));
            }
        }

        /// <summary/>
        public void CreateTab()
        {
            // Creation and activation are timed as one action. Activating the new tab then opens
            // its document through the ActiveTab binding.
            GetTabSwitchLogger().TimeAction(LoggingConstants.CreateTab, () =>
            {
                IChartTab tab = _tabService.CreateTab();
                _tabService.Activate(tab);
            });
        }

        private bool CanDeleteTab(ChartTabViewModel tabViewModel)
        {
            // The tab view model itself can also veto deletion through CanDelete.
            return tabViewModel != null && Tabs.Contains(tabViewModel) && tabViewModel.CanDelete();
        }

        /// <summary/>
        public void DeleteTab(ChartTabViewModel tabViewModel)
        {
            Contract.Requires(tabViewModel != null);
            Contract.Requires(Tabs.Contains(tabViewModel));

            // DeleteTab is public and can be called without going through the command, so the
            // CanDelete check is repeated. A tab that refuses deletion is left in place without
            // any error.
            if (!tabViewModel.CanDelete())
            {
                return;
            }

            _tabService.Delete(tabViewModel.Tab);
        }

        private void MoveTab(TabMovedEventArgs e)
        {
            Contract.Requires(e != null);
            Contract.Requires(e.FromIndex >= 0 && e.FromIndex < Tabs.Count);
            Contract.Requires(e.ToIndex >= 0 && e.ToIndex < Tabs.Count);

            // Converts the UI's move event into the index-based overload. Both indexes have
            // already been checked against Tabs.
            MoveTab(e.FromIndex, e.ToIndex);
        }

        /// <summary/>
        public void MoveTab(int fromIndex, int toIndex)
        {
            Contract.Requires(fromIndex >= 0 && fromIndex < Tabs.Count);
            Contract.Requires(toIndex >= 0 && toIndex < Tabs.Count);

            // The source index is looked up in the view model list, which follows the service's
            // order. The service then receives the tab itself and the target index.
            _tabService.Move(Tabs[fromIndex].Tab, toIndex);
        }


        private ILogInfoManager GetTabSwitchLogger()
        {
            // All tab timings share the logger stored under TabSwitchLoggingKey, so create,
            // activate and overall times end up in one log.
            return _loggerService.GetOrCreateLogger(LoggingConstants.TabSwitchLoggingKey);
        }
    }
}
