using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel.Composition;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Composition;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.DocumentsManager;
using log4net;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Application.TDI
{
    [Export(typeof(IChartTabService))]
    [PartCreationPolicy(CreationPolicy.Shared)]
    internal class ChartTabService : IChartTabService
    {
        private const string NewTabLabel = "New Tab";
        private readonly ChartTabCollection _tabs;

        [ImportingConstructor]
        public ChartTabService(
            [UIServices]
            IServiceProvider uiServices)
        {
            _uiServices = uiServices;

            _tabs = new ChartTabCollection();
            CreateTab();
        }

        /// <summary>
        /// Restores the tab state from the given JSON.
        /// Returns false if the JSON could not be deserialized.
        /// </summary>
        internal bool TryLoad(string json)
        {
            Contract.Requires(json != null);

            try
            {
                // this will throw if any expected properties are missing
                ChartTabCollection tabs = JsonConvert.DeserializeObject<ChartTabCollection>(json);
                if (tabs == null)
                {
                    Log.Error("Failed to load chart tab state");
                    return false;
                }
                // Reset replaces the contents of the existing collection instead of swapping in
                // the deserialized one, so anything holding the Tabs reference keeps seeing the
                // live collection.
                _tabs.Reset(tabs.Cast<ChartTab>());
                // The deserialized Active is assigned as-is; it is expected to be one of the
                // loaded tabs.
                _tabs.Active = (ChartTab)tabs.Active;
                _tabs.IsVisible = tabs.IsVisible;

                // If no tabs were loaded, create a new one
                if (_tabs.Count == 0)
                {
                    // Keeps the rule that the service always holds at least one tab, which Delete
                    // relies on.
                    CreateTab();
                }
            }
            catch (JsonException e)
            {
                Log.Error("Failed to load chart tab state", e);
                return false;
            }
            
            var chartServices = _uiServices.GetServiceOrThrow<IChartsServices>();

            // The returned task is not awaited, so this call does not block loading.
            chartServices.BlacklistNewNamesAsync(_tabs.Select(x => x.Chart).ToArray());

            // Only hidden tabs' working charts are checked; these are the files RemoveHiddenTabs
            // later deletes.
            var filesExistTask = chartServices.DocumentsExist(_tabs.Where(t => t.IsHidden).Select(t => t.WorkingChart));

            var coordinator = _uiServices.GetServiceOrThrow<ICoordinator>();
            // The result is applied on the UI thread and only when the check finishes
            // successfully; on fault or cancel, ConfirmedFilesExist keeps its previous value.
            coordinator.ContinueOnUI(
                filesExistTask,
                () => ConfirmedFilesExist = filesExistTask.Result.Where(kvp => kvp.Value).Select(kvp => kvp.Key).ToList().AsReadOnly(),
                TaskContinuationOptions.OnlyOnRanToCompletion
                );

            return true;
        }

        /// <summary>
        /// Removes all tabs in the current collection that are hidden.
        /// Any charts associated with these tabs are deleted.
        /// </summary>
        private void RemoveHiddenTabs()
        {
            var filesToDelete = new List<ChartDocument>();

            // ToList snapshots the hidden tabs first, because Delete removes from _tabs and would
            // break enumeration of the live collection.
            _tabs.Where(t => t.IsHidden).ToList().ForEach(t =>
            {
                filesToDelete.Add(new ChartDocument(new DocumentInfo(t.WorkingChart)));
                // Delete requires more than one tab, so if every tab is hidden, removing the last
                // one breaks that precondition.
                Delete(t);
            });

            var chartServices = _uiServices.GetServiceOrThrow<IChartsServices>();
            // Documents are deleted in one batch after all tabs are removed.
            chartServices.DeleteChartDocuments(filesToDelete);
        }

        /// <summary>
        /// Clears the working chart of each given tab and deletes the associated working chart documents.
        /// </summary>
        public void RemoveAndDeleteTabWorkingChart(IEnumerable<IChartTab> tabs)
        {
            Contract.Requires(tabs != null);

            // find working charts, add to doc info list to delete, and clean up tab
            var filesToDelete = new List<ChartDocument>();
            
            foreach (var tab in tabs)
            {
                var wc = tab.WorkingChart;

                // Tabs with no working chart are skipped, so an empty path never reaches the
                // delete call.
                if (!FilePathInfo.IsPathEmpty(wc))
                {
                    // clear working chart reference
                    SetWorkingChart(tab, FilePathInfo.Empty);
                    var doc = new ChartDocument(new DocumentInfo(wc));
                    filesToDelete.Add(doc);
                }
            }

            var chartServices = _uiServices.GetServiceOrThrow<IChartsServices>();
            chartServices.DeleteChartDocuments(filesToDelete);
        }

        /// <summary>
        /// Serializes all non-empty tabs to JSON. Hidden tabs and their working charts are removed first.
        /// If the active tab is not among the serialized tabs, the first one is shown and made active.
        /// </summary>
        public string SerializeTabState(ChartDocumentsManager docMan, IChartsServices chartServices)
        {
            Contract.Requires(docMan != null);
            Contract.Requires(chartServices != null);

            var tabs = new ChartTabCollection {
                IsVisible = _tabs.IsVisible
            };

            // Remove hidden tabs (if any) and any associated charts.
            RemoveHiddenTabs();
            
            bool containsActiveChart = false;
            // Saved tabs are clones, so hiding or unhiding for the JSON never changes the live
            // tabs.
            foreach (IChartTab tab in Tabs)
            {
                // don't save empty tabs
                if (FilePathInfo.IsPathEmpty(tab.Chart))
                {
                    continue;
                }

                bool hide = false;
                // Only the active document or an unsaved one is checked; a tab whose chart matches
                // neither keeps hide false and its working chart unchanged.
                var doc = (docMan.ActiveDocument.DocumentInfo.GuiFilePathInfo == tab.Chart)
                    ? docMan.ActiveDocument
                    : docMan.UnsavedDocuments.SingleOrDefault(d => d.DocumentInfo.GuiFilePathInfo == tab.Chart);
                
                if (doc != null)
                {
                    switch (doc.DocumentInfo.DocumentState)
                    {
                        case DocumentSaveState.Saved:
                            break;

                        case DocumentSaveState.New:
                            // don't hide the active tab
                            hide = (Tabs.Active != tab);

                            // re-apply working chart if necessary
                            if (FilePathInfo.IsPathEmpty(tab.WorkingChart))
                            {
                                // The tab needs a working path so the temporary content has a file
                                // to restore from.
                                SetWorkingChart(tab, chartServices.GenerateWorkingFilePath());
                            }
                            break;

                        case DocumentSaveState.Dirty:
                            // re-apply working chart if necessary
                            if (FilePathInfo.IsPathEmpty(tab.WorkingChart))
                            {
                                SetWorkingChart(tab, chartServices.GenerateWorkingFilePath());
                            }
                            
                            break;

                        default:
                            throw new InvalidOperationException($"Unhandled value of DocumentSaveState: {doc.DocumentInfo.DocumentState}");
                    }
                }

                var clone = CloneTab(tab);

                if (hide)
                {
                    Hide(clone);
                }

                tabs.Add(clone);

                // Set the clone as active if this is the active tab
                if (Tabs.Active == tab)
                {
                    containsActiveChart = true;
                    tabs.Active = clone;
                }
            }

            // Covers an active tab that was empty and skipped. With no saved tabs at all, Active
            // stays unset and an empty collection is written.
            if (!containsActiveChart && tabs.Any())
            {
                // Show the first tab and set it as active
                var first = tabs.First();
                // The fallback active tab must be visible, even if it was marked hidden above.
                Unhide(first);
                tabs.Active = first;
            }

            return JsonConvert.SerializeObject(tabs);
        }

        public IChartTabCollection Tabs
        {
            get
            {
                Contract.Ensures(Contract.Result<IChartTabCollection>() != null);
                return _tabs;
            }
        }

        /// <summary>
        /// Creates a tab with no Chart
        /// </summary>
        public IChartTab CreateTab()
        {
            Contract.Ensures(Contract.Result<IChartTab>() != null);
            Contract.Ensures(Tabs.Contains(Contract.Result<IChartTab>()));

            var tab = new ChartTab(NewTabLabel);
            _tabs.Add(tab);

            return tab;
        }

        /// <summary>
        /// Makes the given tab active
        /// </summary>
        public void Activate(IChartTab tab)
        {
            Contract.Requires(tab != null);
            Contract.Ensures(Tabs.Active == tab);
            _tabs.Active = tab;
        }

        /// <summary>
        /// Hides the specified tab
        /// </summary>
        public void Hide(IChartTab tab)
        {
            Contract.Requires(tab != null);
            Contract.Ensures(tab.IsHidden);
            ((ChartTab) tab).IsHidden = true;
        }

        /// <summary>
        /// Unhides the specified tab
        /// </summary>
        public void Unhide(IChartTab tab)
        {
            Contract.Requires(tab != null);
            Contract.Ensures(!tab.IsHidden);
            ((ChartTab)tab).IsHidden = false;
        }

        /// <summary>
        /// Deletes the specified tab
        /// </summary>
        public void Delete(IChartTab tab)
        {
            Contract.Requires(tab != null);
            // Deleting the last tab is not allowed; at least one always remains.
            Contract.Requires(Tabs.Count > 1);
            Contract.Ensures(!Tabs.Contains(tab));
            _tabs.Remove((ChartTab)tab);
        }

        /// <summary>
        /// Moves the specified tab to the specified index
        /// </summary>
        public void Move(IChartTab tab, int newIndex)
        {
            Contract.Requires(tab != null);
            // The index is measured in the current list, so 0..Count-1; with 3 tabs, 2 moves a tab
            // to the end.
            Contract.Requires(newIndex >= 0 && newIndex < Tabs.Count);
            Contract.Ensures(Tabs.IndexOf(tab) == newIndex);
            _tabs.Move((ChartTab)tab, newIndex);
        }

        /// <summary>
        /// Renames the specified tab
        /// </summary>
        public void Rename(IChartTab tab, string label)
        {
            Contract.Requires(tab != null);
            Contract.Requires(label != null);
            Contract.Ensures(tab.Label == label);
            ((ChartTab)tab).Label = label;
        }

        /// <summary>
        /// Locks the specified tab
        /// </summary>
        public void Lock(IChartTab tab)
        {
            Contract.Requires(tab != null);
            Contract.Ensures(tab.IsLocked);
            ((ChartTab)tab).IsLocked = true;
        }

        /// <summary>
        /// Unlocks the specified tab
        /// </summary>
        public void Unlock(IChartTab tab)
        {
            Contract.Requires(tab != null);
            Contract.Ensures(!tab.IsLocked);
            ((ChartTab)tab).IsLocked = false;
            
            if (!FilePathInfo.IsPathEmpty(tab.Chart))
            {
                ((ChartTab)tab).Label = tab.Chart.Name;
            }
        }

        /// <summary>
        /// Sets the specified tab's chart
        /// </summary>
        public void SetChart(IChartTab tab, FilePathInfo chart)
        {
            Contract.Requires(tab != null);
            Contract.Ensures(tab.Chart == chart);
            
            ((ChartTab)tab).Chart = chart;

            // A locked tab keeps its label when its chart changes; an empty chart never overwrites
            // the label.
            if (!tab.IsLocked && !FilePathInfo.IsPathEmpty(chart))
            {
                ((ChartTab) tab).Label = chart.Name;
            }
        }

        public void SetWorkingChart(IChartTab tab, FilePathInfo workingChart)
        {
            Contract.Requires(tab != null);
            Contract.Ensures(tab.WorkingChart == workingChart);

            ((ChartTab)tab).WorkingChart = workingChart;
        }

        /// <summary>
        /// Shows the tabs
        /// </summary>
        public void ShowTabs()
        {
            Contract.Ensures(Tabs.IsVisible);
            _tabs.IsVisible = true;
        }

        /// <summary>
        /// Hides the tabs
        /// </summary>
        public void HideTabs()
        {
            Contract.Ensures(!Tabs.IsVisible);
            _tabs.IsVisible = false;
        }

        /// <summary>
        /// Creates a copy of the specified tab
        /// </summary>
        public IChartTab CloneTab(IChartTab tab)
        {
            Contract.Requires(tab != null);
            // Shallow copy: the path values are shared, only the tab object is new.
            var results = new ChartTab(tab.Label)
            {
                Chart = tab.Chart,
                WorkingChart = tab.WorkingChart,
                IsHidden = tab.IsHidden,
                IsLocked = tab.IsLocked
            };
            return results;
        }

        public event EventHandler<FilesExistEventArgs> ConfirmedFilesExistChanged;

        private void RaiseConfirmedFilesExistChangedEvent(ReadOnlyCollection<FilePathInfo> filePaths)
        {
            // The handler is copied to a local first, so an unsubscribe between the null check and
            // the call cannot cause a null call.
            var eh = ConfirmedFilesExistChanged;
            if (eh != null)
                eh(this, new FilesExistEventArgs(filePaths));
        }

        public ReadOnlyCollection<FilePathInfo> ConfirmedFilesExist
        {
            // A new read-only wrapper is returned on each call; callers cannot change the stored
            // list.
            get { return _confirmedFilesExist.AsReadOnly(); }
            set
            {
                Contract.Requires(value != null);
                // The value is copied, so later changes to the caller's list do not reach this
                // service.
                _confirmedFilesExist = value.ToList();
                RaiseConfirmedFilesExistChangedEvent(value);
            }
        }

        private readonly IServiceProvider _uiServices;

        private List<FilePathInfo> _confirmedFilesExist = new List<FilePathInfo>();

        private static readonly ILog Log = LogManager.GetLogger(typeof(ChartTabService));
    }

    public class FilesExistEventArgs : EventArgs
    {
        public ReadOnlyCollection<FilePathInfo> Files
        {
            get { return _files; }
        }

        public FilesExistEventArgs(ReadOnlyCollection<FilePathInfo> files)
        {
            _files = files;
        }

        private readonly ReadOnlyCollection<FilePathInfo> _files;
    }
}
