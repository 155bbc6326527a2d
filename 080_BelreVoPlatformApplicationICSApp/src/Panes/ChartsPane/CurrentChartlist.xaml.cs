/*
 * Backs a chart tree pane: the control turns clicks on tree items into opening a chart in the
 * current tab or a new one, and the view models build that tree for either the all-charts listing
 * or one chartlist document. Each view model starts with a single loading placeholder child and
 * registers handlers by model property name in _modelPropertyChangedActions. It then attaches
 * ModelPropertyChanged to the model's PropertyChangedWithData on the model thread through
 * ICoordinator.ScheduleOnModel and requests copies of the data it needs. "CurrentChart"
 * notifications drive selection: all nodes are unselected, then the new path is selected. Dispose
 * detaches the same handlers through the scheduler again.
 */
using BelreVo.Platform.Application.ICS.Application.Shell;
using BelreVo.Platform.Application.ICS.Core;
using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Application.Panes.Projects;

namespace BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane {
    public partial class CurrentChartlist : UserControl {
        public CurrentChartlist() {
            InitializeComponent();
        }

        /// <summary>
        /// When an item becomes selected while keyboard focus is not inside it, it is scrolled into
        /// view; when focus is already within it, no scrolling is done.
        /// </summary>
        private void ItemSelected(object sender, RoutedEventArgs e) {
            var item = sender as TreeViewItem;
            if (item == null)
                return;

            if (!item.IsKeyboardFocusWithin) {
                item.BringIntoView();
            }
        }

        /// <summary>
        /// Decides on mouse down, before selection changes, how a chart item opens: Ctrl+Left or
        /// Middle opens it in a new tab, and plain Left opens it in place. For example, Ctrl+Left
        /// sets openSecondaryTab, so only OpenChartInNewTabAsync runs. Middle sets openTertiaryTab
        /// and is not Left, so again only the new-tab call runs. Right button opens nothing.
        /// </summary>
        private void OnPreviewMouseDown(object sender, MouseButtonEventArgs e) {
            var item = sender as TreeViewItem;
            if (item == null)
                return;
            var header = item.Header as ChartlistTreeChartBaseViewModel;
            // Headers that are not chart view models cannot stay selected and trigger no open.
            if (header == null) {
                item.IsSelected = false;
                return;
            }
            // A chart that is already selected is not opened again.
            if (header.IsSelected)
                return;
            // Ctrl counts only together with the left button; Ctrl+Middle still takes the
            // middle-button path below.
            var openSecondaryTab = Keyboard.Modifiers.HasFlag(ModifierKeys.Control) &&
                e.ChangedButton == MouseButton.Left;
            var openTertiaryTab = e.ChangedButton == MouseButton.Middle;
            if (openSecondaryTab || openTertiaryTab) {
                header.OpenChartInNewTabAsync();
            }
            // Ctrl+Left was handled above, so it is excluded here so that it does not also open
            // the chart in the current tab.
            if (!openSecondaryTab && e.ChangedButton == MouseButton.Left) {
                header.OpenChartAsync();
            }
        }
    }

    //
    // DATA
    //

    #region "CHART LIST"

    internal abstract class CurrentBaseTreeViewModel : BaseViewModel {
        /// <summary>
        /// Shared with subclasses, which request "CurrentChart" from it after subscribing.
        /// </summary>
        protected readonly Model.DocumentsManager.ChartDocumentsManager _chartsMgr;
        private readonly Core.ObservableProperty<string> _label;
        private ObservableCollection<TreeViewItemViewModel> _children;
        /// <summary>
        /// Path last taken from a "CurrentChart" notification. It is used to skip repeated
        /// notifications and to reselect the chart after the children are rebuilt.
        /// </summary>
        protected IO.FilePathInfo _currentSelectedChartPath;
        /// <summary>
        /// Guards this class's Dispose only; each subclass keeps its own flag.
        /// </summary>
        private bool _isDisposed;

        /// <summary>
        /// Names are logged through ToString, so renaming a member changes the usage log value.
        /// </summary>
        private enum ChartlistAction {
            Open,
            OpenAll,
            Refresh,
            SetAllDefault,
        }

        public string Label {
            get { return _label.Value; }
            set {
                _label.Value = value;
            }
        }

        public ObservableCollection<TreeViewItemViewModel> Children {
            get {
                return _children;
            }
            // A null value keeps the old collection but still raises the Children change
            // notification.
            protected set {
                if (value != null)
                    _children = value;
                OnPropertyChanged("Children");
            }
        }

        /// <summary>
        /// Subclasses answer these two flags with opposite values.
        /// </summary>
        public abstract bool IsAllChartsList { get; }

        public abstract bool IsAChartList { get; }



        public CurrentBaseTreeViewModel(
            IServiceProvider services,
            Model.DocumentsManager.ChartDocumentsManager chartsMgr) :
            base(services) 
        {
            _chartsMgr = chartsMgr;
            // The lone LoadingChild placeholder marks that no model data has arrived yet;
            // CurrentAllChartsTreeViewModel relies on it to decide whether to build its list.
            _children = new ObservableCollection<TreeViewItemViewModel> { TreeViewItemViewModel.LoadingChild };
            _currentSelectedChartPath = IO.FilePathInfo.Empty;

            // Each action logs its ChartlistAction name first and then looks up
            // IChartlistsServices on every run rather than caching it.
            _openChartlistAction = () => {
                LogChartListAction(ChartlistAction.Open);
                Services.GetService<Services.IChartlistsServices>().OpenDocumentAsync();
            };
            _openChartlistCommand = new GalaSoft.MvvmLight.Command.RelayCommand(_openChartlistAction);
            _openAllChartsAction = () => {
                LogChartListAction(ChartlistAction.OpenAll);
                Services.GetService<Services.IChartlistsServices>().OpenAllChartsListAsync();
            };
            _openAllChartsCommand = new GalaSoft.MvvmLight.Command.RelayCommand(_openAllChartsAction);
            _refreshAllChartsAction = () => {
                LogChartListAction(ChartlistAction.Refresh);
                Services.GetService<Services.IChartlistsServices>().RefreshAllChartsAsync();
            };
            _refreshAllChartsCommand = new GalaSoft.MvvmLight.Command.RelayCommand(_refreshAllChartsAction);
            _setAllChartsDefaultAction = () => {
                LogChartListAction(ChartlistAction.SetAllDefault);
                Services.GetService<Services.IChartlistsServices>().SetAllChartsInitialChartlistAsync();
            };
            _setAllChartsDefaultCommand = new GalaSoft.MvvmLight.Command.RelayCommand(_setAllChartsDefaultAction);
            _createNewChartlistCommand = new GalaSoft.MvvmLight.Command.RelayCommand(CreateNewChartlistCommandHandler);
            // Logs a fixed "Manage" entry and then switches the shell to the chartlist editor.
            _switchToChartlistEditorAction = () => { 
                General.Utilities.LogUsageUtilities.TryLogAsJsonValue(
                    General.Utilities.LogUsageUtilities.LogConstants.ChartOps,
                    () => {
                        return new {
                            Manage = "Manage",
                        };
                    });
                Services.GetService<IChartingApplication>().ShellViewModel.ShowChartListEditorApplication();
            };
            _switchToChartlistEditorCommand = new GalaSoft.MvvmLight.Command.RelayCommand(_switchToChartlistEditorAction);

            _label = CreateProperty<string>("Label");

            // Model Property Changed Actions
            _modelPropertyChangedActions.Add("CurrentChart", obj => {
                if (obj != null) {
                    IO.FilePathInfo chartPath = (IO.FilePathInfo)obj;
                    if (IO.GuiPath.IsPathEquivalent(chartPath, _currentSelectedChartPath))
                        return;
                    UnSelectAll();
                    _currentSelectedChartPath = chartPath;
                    SetSelectedChart(chartPath);
                }
            });
            // Schedule Setting Up Model Property Changed Event Receiving
            Services.GetServiceOrThrow<ICoordinator>().ScheduleOnModel(delegate {
                _chartsMgr.PropertyChangedWithData += ModelPropertyChanged;
            });
        }

        /// <summary>
        /// For example, ChartlistAction.Refresh is logged as ChartListAction = "Refresh" under the
        /// ChartOps constant.
        /// </summary>
        private void LogChartListAction(ChartlistAction action) {
            var logName = action.ToString();

            General.Utilities.LogUsageUtilities.TryLogAsJsonValue(
                General.Utilities.LogUsageUtilities.LogConstants.ChartOps,
                () => {
                    return new {
                        ChartListAction = logName,
                    };
                });
        }

        /// <summary>
        /// Only children that are ChartlistTreeBaseViewModel receive the path; the placeholder and
        /// other node types are skipped.
        /// </summary>
        public void SetSelectedChart(IO.FilePathInfo filePath) {
            if (Children == null)
                return;
            foreach (var child in Children) {
                var tree = child as ChartlistTreeBaseViewModel;
                if (tree != null)
                    tree.SetSelectedChart(filePath);
            }
        }

        /// <summary>
        /// Every child clears its own selection; there is no null check here, unlike
        /// SetSelectedChart.
        /// </summary>
        public void UnSelectAll() {
            foreach (var child in Children) {
                child.UnSelectAll();
            }
        }

        /// <summary>
        /// The handler is removed through the same scheduler used to add it. With disposing false,
        /// the object is only marked as disposed.
        /// </summary>
        protected override void Dispose(bool disposing) {
            if (_isDisposed) return;
            if (disposing) {
                Services.GetServiceOrThrow<ICoordinator>().ScheduleOnModel(delegate {
                    _chartsMgr.PropertyChangedWithData -= ModelPropertyChanged;
                });
            }
            _isDisposed = true;
        }

        private readonly GalaSoft.MvvmLight.Command.RelayCommand _openChartlistCommand;
        private readonly System.Action _openChartlistAction;

        public System.Windows.Input.ICommand OpenChartlistCommand {
            get { return _openChartlistCommand; }
        }

        private readonly GalaSoft.MvvmLight.Command.RelayCommand _openAllChartsCommand;
        private readonly System.Action _openAllChartsAction;

        public System.Windows.Input.ICommand OpenAllChartsCommand {
            get { return _openAllChartsCommand; }
        }

        private readonly GalaSoft.MvvmLight.Command.RelayCommand _refreshAllChartsCommand;
        private readonly System.Action _refreshAllChartsAction;

        public System.Windows.Input.ICommand RefreshAllChartsCommand {
            get { return _refreshAllChartsCommand; }
        }

        private readonly GalaSoft.MvvmLight.Command.RelayCommand _setAllChartsDefaultCommand;
        private readonly System.Action _setAllChartsDefaultAction;
        public System.Windows.Input.ICommand SetAllChartsDefaultCommand {
            get { return _setAllChartsDefaultCommand; }
        }

        private readonly GalaSoft.MvvmLight.Command.RelayCommand _createNewChartlistCommand;

        public System.Windows.Input.ICommand CreateNewChartlistCommand {
            get { return _createNewChartlistCommand; }
        }

        /// <summary>
        /// The editor is shown before its CreateNewChartlistCommand is executed, so the new
        /// chartlist is created in the visible editor.
        /// </summary>
        private void CreateNewChartlistCommandHandler() {
            General.Utilities.LogUsageUtilities.TryLogAsJsonValue(
                General.Utilities.LogUsageUtilities.LogConstants.ChartOps,
                () => {
                    return new {
                        CreateNew = "CreateNew",
                    };
                });
            var app = Services.GetService<IChartingApplication>();
            var shellVm = app.ShellViewModel;
            shellVm.ShowChartListEditorApplication();
            shellVm.ChartlistEditorApplication.CreateNewChartlistCommand.Execute(null);
        }

        private readonly GalaSoft.MvvmLight.Command.RelayCommand _switchToChartlistEditorCommand;
        private readonly System.Action _switchToChartlistEditorAction;
        public System.Windows.Input.ICommand SwitchToChartlistEditorCommand {
            get { return _switchToChartlistEditorCommand; }
        }
    }

    /// <summary>
    /// Tree for the all-charts listing. Its top-level nodes are directory view models built from
    /// the online file system content.
    /// </summary>
    internal class CurrentAllChartsTreeViewModel : CurrentBaseTreeViewModel {
        private readonly Model.OnlineFileSystem.OnlineFileSystemContent _fileSystemContent;
        private bool _isDisposed;

        public override bool IsAllChartsList {
            get { return true; }
        }
        public override bool IsAChartList {
            get { return false; }
        }

        public CurrentAllChartsTreeViewModel(
            IServiceProvider services,
            Model.DocumentsManager.ChartDocumentsManager chartsMgr,
            Model.OnlineFileSystem.OnlineFileSystemContent content)
            : base(services, chartsMgr) 
        {
            _fileSystemContent = content;
            Label = string.Format(ChartsResources.ChartList, ChartsResources.AllCharts);

            // Model Property Changed Actions
            _modelPropertyChangedActions.Add("Children", obj => {
                if (!(obj is System.Collections.Generic.IEnumerable<Model.OnlineFileSystem.OnlineDirectoryInfo>))
                    return;
                RegenerateChildrenList(
                    (System.Collections.Generic.IEnumerable<Model.OnlineFileSystem.OnlineDirectoryInfo>)obj);
            });
            // Schedule Setting Up Model Property Changed Event Receiving
            Services.GetServiceOrThrow<ICoordinator>().ScheduleOnModel(delegate {
                _fileSystemContent.PropertyChangedWithData += ModelPropertyChanged;
                _fileSystemContent.RequestForCopyOfData("Children");
                _chartsMgr.RequestForCopyOfData("CurrentChart");
            }); 
        }

        /// <summary>
        /// Builds the list only while the placeholder is still the sole child: the first
        /// notification replaces it with one directory view model per entry. Any later
        /// notification, including one after an empty first list left zero children, changes
        /// nothing.
        /// </summary>
        private void RegenerateChildrenList(System.Collections.Generic.IEnumerable<Model.OnlineFileSystem.OnlineDirectoryInfo> newlist) {
            if (Children.Count == 1 && Children[0] == TreeViewItemViewModel.LoadingChild) {
                Children = new ObservableCollection<TreeViewItemViewModel>(
                    from dir in newlist
                    select new ChartlistTreeDirectoryViewModel(Services, dir, null));
                return;
            }
        }

        /// <summary>
        /// The base Dispose detaches the charts manager handler first; then the file system content
        /// handler is detached on the model thread.
        /// </summary>
        protected override void Dispose(bool disposing) {
            if (_isDisposed) return;
            if (disposing) {
                base.Dispose(disposing);
                Services.GetServiceOrThrow<ICoordinator>().ScheduleOnModel(delegate {
                    _fileSystemContent.PropertyChangedWithData -= ModelPropertyChanged;
                });
            }
            _isDisposed = true;
        }
    }

    /// <summary>
    /// Tree for one chartlist document, whose top-level nodes are charts and groups, with edit and
    /// batching commands tied to its file path.
    /// </summary>
    internal class CurrentChartlistTreeViewModel : CurrentBaseTreeViewModel {
        private readonly Model.Documents.ChartlistDocument _chartlist;
        private bool _isDisposed;

        
        public override bool IsAllChartsList {
            get { return false; }
        }
        public override bool IsAChartList {
            get { return true; }
        }


        private readonly GalaSoft.MvvmLight.Command.RelayCommand _batchingOptionsCommand;
        private readonly GalaSoft.MvvmLight.Command.RelayCommand _editCurrentChartlistCommand;
        public System.Windows.Input.ICommand BatchingOptionsCommand { get { return _batchingOptionsCommand; } }
        public System.Windows.Input.ICommand EditCurrentChartlistCommand {
            get { return _editCurrentChartlistCommand; }
        }

        /// <summary>
        /// Stays Empty until "GuiFilePathInfo" is reported; while empty, both path-dependent
        /// commands are disabled.
        /// </summary>
        private IO.FilePathInfo _chartlistPath = IO.FilePathInfo.Empty;

        public CurrentChartlistTreeViewModel(
            IServiceProvider services,
            Model.DocumentsManager.ChartDocumentsManager chartsMgr, 
            Model.Documents.ChartlistDocument doc) : 
            base(services, chartsMgr) 
        {
            _chartlist = doc ;

            // Both commands are enabled only for a non-empty, writable chartlist path.
            _editCurrentChartlistCommand = new GalaSoft.MvvmLight.Command.RelayCommand(
                EditCurrentChartlistCommandHandler,
                EditCurrentChartlistAvailable);
            _batchingOptionsCommand = new GalaSoft.MvvmLight.Command.RelayCommand(
                BatchingOptionsCommandHandler,
                BatchOptionsAvailable);


            // Model Property Changed Actions
            _modelPropertyChangedActions.Add("Children", o => {
                if (!(o is System.Collections.Generic.IEnumerable<Model.Documents.ChartlistInternalItem>)) return;
                RegenerateChildrenList((System.Collections.Generic.IEnumerable<Model.Documents.ChartlistInternalItem>)o);
            });
            _modelPropertyChangedActions.Add("Label", o => {
                if (!(o is string)) return;
                // The document's label is formatted into the ChartsResources.ChartList pattern.
                Label = string.Format(ChartsResources.ChartList, (string)o);
            });
            // After storing the new path, both commands raise CanExecuteChanged so bound controls
            // query availability again.
            _modelPropertyChangedActions.Add("GuiFilePathInfo", o => {
                if (!(o is IO.FilePathInfo)) return;
                _chartlistPath = (IO.FilePathInfo)o;
                _batchingOptionsCommand.RaiseCanExecuteChanged();
                _editCurrentChartlistCommand.RaiseCanExecuteChanged();
            });
            // Schedule Setting Up Model Property Changed Event Receiving
            Services.GetServiceOrThrow<ICoordinator>().ScheduleOnModel(
                delegate {
                    // The document is cast to ChartlistItemsWithChildren to subscribe. Label, path
                    // and Children are requested before CurrentChart.
                    var chartlistItems = (Model.Documents.ChartlistItemsWithChildren)_chartlist;
                    chartlistItems.PropertyChangedWithData += ModelPropertyChanged;
                    chartlistItems.RequestForCopyOfData("Label");
                    chartlistItems.RequestForCopyOfData("GuiFilePathInfo");
                    chartlistItems.RequestForCopyOfData("Children");
                    _chartsMgr.RequestForCopyOfData("CurrentChart");
                });
        }

        /// <summary>
        /// Does nothing when no document was given; otherwise it hands the document to the batch
        /// options editor.
        /// </summary>
        protected void BatchingOptionsCommandHandler() {
            if (_chartlist == null)
                return;
            Services.GetServiceOrThrow<Services.IChartlistsServices>().EditDocumentBatchOptionsAsync(_chartlist);
        }
        /// <summary>
        /// Empty path gives false; otherwise writability of the file decides.
        /// </summary>
        protected bool BatchOptionsAvailable() {
            if (IO.FilePathInfo.IsPathEmpty(_chartlistPath)) return false;
            return IO.FilePathInfo.IsFilePathWritable(_chartlistPath);
        }

        /// <summary>
        /// Shows the editor first, then expands only this chartlist in it.
        /// </summary>
        protected void EditCurrentChartlistCommandHandler() {
            var app = Services.GetService<IChartingApplication>();
            var shellVm = app.ShellViewModel;
            shellVm.ShowChartListEditorApplication();
            shellVm.ChartlistEditorApplication.OnlyExpandChartlist(_chartlist);
        }
        /// <summary>
        /// Same rule as BatchOptionsAvailable: a non-empty, writable path is required.
        /// </summary>
        protected bool EditCurrentChartlistAvailable() {
            if (IO.FilePathInfo.IsPathEmpty(_chartlistPath)) return false;
            return IO.FilePathInfo.IsFilePathWritable(_chartlistPath);
        }

        /// <summary>
        /// This uses the same memory for previously loaded nodes for speed purposes.
        /// </summary>
        private void RegenerateChildrenList(System.Collections.Generic.IEnumerable<Model.Documents.ChartlistInternalItem> newList) {
            // For each new item, the first existing node whose model matches is kept. For example,
            // old nodes A, B and new items B, C give B (reused) and a new node for C, while A is
            // dropped. Items that are neither charts nor groups get no node.
            var freshList = new ObservableCollection<TreeViewItemViewModel>();
            foreach (var newItem in newList) {
                var nodeAdded = false;
                foreach (var node in Children) {
                    if (node.ModelIsSameAs(newItem)) {
                        // if the nodes are the same...reuse the previous one
                        freshList.Add(node);
                        nodeAdded = true;
                        break;
                    }
                }
                // brand new item!
                if (!nodeAdded) {
                    // New charts and groups are created without a parent, as top-level nodes.
                    if (newItem is Model.Documents.ChartlistInternalChart) {
                        var chart = newItem as Model.Documents.ChartlistInternalChart;
                        freshList.Add(new ChartlistTreeInternalChartViewModel(Services, chart, null));
                    }
                    else if (newItem is Model.Documents.ChartlistInternalGroup) {
                        var group = newItem as Model.Documents.ChartlistInternalGroup;
                        freshList.Add(new ChartlistTreeGroupViewModel(Services, group, null));
                    }
                }
            }
            // Replacing the whole collection raises one Children notification. Selection is then
            // reapplied because newly created nodes do not carry it.
            Children = freshList;
            SetSelectedChart(_currentSelectedChartPath);
        }

        /// <summary>
        /// Mirrors the all-charts Dispose: the base detaches from the charts manager, then the
        /// document handler is removed on the model thread.
        /// </summary>
        protected override void Dispose(bool disposing) {
            if (_isDisposed) return;
            if (disposing) {
                base.Dispose(disposing);
                Services.GetServiceOrThrow<ICoordinator>().ScheduleOnModel(delegate {
                    ((Model.Documents.ChartlistItemsWithChildren)_chartlist).PropertyChangedWithData -= ModelPropertyChanged;
                });
            }
            _isDisposed = true;
        }
    }

    #endregion
}
