using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Application.TDI;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.Documents;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Windows;
using System.Windows.Input;

namespace BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane
{
    /// <summary>
    /// Provides a view model of <see cref="ChartTab"/> objects.
    /// </summary>
    public class UnsavedChartCollectionViewModel : ObservableBase
    {
        #region Member variables
        /// <summary>
        /// The Chart Tab Service.
        /// </summary>
        private readonly IChartTabService _tabService;

        /// <summary>
        /// The Chart Service.
        /// </summary>
        private readonly IChartsServices _chartService;

        /// <summary>
        /// The collection of unsaved tabs view models.
        /// </summary>
        private BoundCollection<UnsavedChartViewModel> _tabs;

        /// <summary>
        /// The delete all command.
        /// </summary>
        private readonly StrongRelayCommand _deleteAllCommand;

        /// <summary>
        /// The value of the <see cref="ShouldDisplay"/> property.
        /// </summary>
        private bool _shouldDisplay;

        /// <summary>
        /// The value of the <see cref="UnsavedSeparatorHeight"/> property.
        /// </summary>
        private GridLength _unsavedSeparatorHeight = new GridLength(0.0);

        /// <summary>
        /// The value of the <see cref="UnsavedChartsHeight"/> property.
        /// </summary>
        private GridLength _unsavedChartsHeight = new GridLength(0.0);

        #endregion

        #region Constructor
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062", Justification = "Contract.")]
        public UnsavedChartCollectionViewModel(IServiceProvider provider)
        {
            Contract.Requires(provider != null);
            _tabService = provider.GetServiceOrThrow<IChartTabService>();
            _chartService = provider.GetServiceOrThrow<IChartsServices>();

            // Tabs stays null until a non-empty list of existing files arrives, either here or
            // through ConfirmedFilesExistChanged, so UpdateTabBasedProperties must not run before
            // then.
            var confirmedFilesExist = _tabService.ConfirmedFilesExist;
            if (confirmedFilesExist.Any())
            {
                SetFilesThatExist(confirmedFilesExist);
            }
            // Each change event calls SetFilesThatExist again, which rebinds Tabs and adds new
            // handlers; the handlers attached to the earlier collection are not removed.
            _tabService.ConfirmedFilesExistChanged += (_, files) => SetFilesThatExist(files.Files);

            // Deletes every hidden tab, whether or not it has a working chart on disk.
            _deleteAllCommand = new StrongRelayCommand(() =>
            {
                // ToList takes a snapshot first because deleting tabs changes _tabService.Tabs
                // while it is being walked.
                var hiddenTabs = _tabService.Tabs.Where(t => t.IsHidden).ToList();
                // Only hidden tabs with a non-empty working chart path get a document to delete;
                // tabs that never reached disk are just removed from the service.
                var savedChartsToDelete = hiddenTabs.Where(x => !FilePathInfo.IsPathEmpty(x.WorkingChart))
                    .Select(x => new ChartDocument(new DocumentInfo(x.WorkingChart)));

                // Files are deleted before the tabs, so each tab's WorkingChart is read while the
                // tab still exists.
                _chartService.DeleteChartDocuments(savedChartsToDelete);
                hiddenTabs.ForEach(_tabService.Delete);
            });
        }

        /// <summary>
        /// Sets the <see cref="Tabs"/> property based on the specified list of files that exist and deletes all other unsaved tabs.
        /// </summary>
        /// <param name="filesThatExist">All chart files that exist on disk.</param>
        private void SetFilesThatExist(IEnumerable<FilePathInfo> filesThatExist)
        {
            // Hidden tabs whose working chart file is no longer on disk are deleted before
            // binding, so they never appear in the list. Hidden tabs with an empty path are kept.
            _tabService.Tabs.Where(tab => tab.IsHidden && !FilePathInfo.IsPathEmpty(tab.WorkingChart) && !filesThatExist.Contains(tab.WorkingChart)).ToList().ForEach(_tabService.Delete);
            // Bind builds one UnsavedChartViewModel per tab in the service, visible or hidden; the
            // pane filters on IsHidden.
            _tabs = _tabService.Tabs.Bind((IChartTab t) => CreateUnsavedChartViewModel(t));
            UpdateTabBasedProperties();

            // Adding or removing tabs can change whether any hidden tab remains.
            _tabs.CollectionChanged += (_, e) =>
            {
                // A reset (tab state loaded, several tabs added) rebuilds every view model.
                if (e.NewItems != null || e.Action == System.Collections.Specialized.NotifyCollectionChangedAction.Reset)
                {
                    foreach (UnsavedChartViewModel added in e.NewItems ?? _tabs.ToList())
                    {
                        added.PropertyChanged += (__, ___) => UpdateTabBasedProperties();
                    }
                }
                UpdateTabBasedProperties();
            };
            // Handlers are attached here to the view models that exist now; view models added to
            // the collection later get their PropertyChanged handler in CollectionChanged above.
            _tabs.ForEach(x =>
            {
                x.PropertyChanged += (_, __) =>
                {
                    UpdateTabBasedProperties();

                };
            });
        }

        /// <summary>
        /// Updates properties based on what tabs are available.
        /// </summary>
        private void UpdateTabBasedProperties()
        {
            // Shows the pane with a 20 pixel separator and a 5* chart area when at least one tab
            // is hidden; otherwise both rows collapse to zero height.
            if (_tabs.Any(t => t.IsHidden))
            {
                ShouldDisplay = true;
                UnsavedSeparatorHeight = new GridLength(20.0);
                UnsavedChartsHeight = new GridLength(5.0, GridUnitType.Star);
            }
            else
            {
                ShouldDisplay = false;
                UnsavedSeparatorHeight = new GridLength(0.0);
                UnsavedChartsHeight = new GridLength(0.0);
            }
        }
        #endregion

        #region Properties
        /// <summary>
        /// Gets the collection of chart tabs view models.
        /// </summary>
        public BoundCollection<UnsavedChartViewModel> Tabs => _tabs;
        #endregion
        
        #region Helpers
        /// <summary>
        /// Creates a <see cref="UnsavedChartViewModel"/> instance for the specified <paramref name="tab"/>.
        /// </summary>
        /// <param name="tab">Tab to create the view model for.</param>
        /// <returns>
        /// The new view model instance.
        /// </returns>
        [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062", MessageId = "0", Justification = "Contract.")]
        private UnsavedChartViewModel CreateUnsavedChartViewModel(IChartTab tab)
        {
            Contract.Requires(tab != null);
            return new UnsavedChartViewModel( _tabService, _chartService, tab);
        }
        #endregion

        #region Commands
        public ICommand DeleteAllCommand => _deleteAllCommand;
        #endregion


        public bool ShouldDisplay
        {
            get => _shouldDisplay;
            private set
            {
                SetProperty(ref _shouldDisplay, value);
            }
        }

        public GridLength UnsavedSeparatorHeight
        {
            get => _unsavedSeparatorHeight;
            private set
            {
                SetProperty(ref _unsavedSeparatorHeight, value);
            }
        }

        public GridLength UnsavedChartsHeight
        {
            get => _unsavedChartsHeight;
            private set
            {
                SetProperty(ref _unsavedChartsHeight, value);
            }
        }
    }
}
