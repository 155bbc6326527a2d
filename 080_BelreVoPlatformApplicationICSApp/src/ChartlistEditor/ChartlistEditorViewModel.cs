/*
 * Presents the online file system as two trees, one of chart directories and one of chartlist
 * directories, and lets the user create a new chartlist. The constructor fills both trees with a
 * loading placeholder, subscribes to the file system on the model thread and requests its
 * "Children" data. When directories arrive, RegenerateChildrenList replaces each tree that still
 * holds only the placeholder. Selecting a chartlist is deferred while the placeholder is present
 * and replayed once the trees are built, which covers a chartlist created before loading finishes.
 * File system access runs through Coordinator.ScheduleOnModel, and results come back through
 * ContinueOnUI.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane;
using BelreVo.Platform.Application.ICS.Application.Services;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Dialogs;
using GalaSoft.MvvmLight.Command;
using Microsoft.Win32;
using Path = System.IO.Path;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Model.OnlineFileSystem;
using BelreVo.Platform.Application.ICS.Application.Panes;

namespace BelreVo.Platform.Application.ICS.Application.ChartlistEditor
{
    public class ChartlistEditorViewModel : BaseViewModel
    {
        #region Model properties

        /// <summary>
        /// File system model taken from the engine proxy; every use of it here is inside a
        /// ScheduleOnModel callback.
        /// </summary>
        private readonly OnlineFileSystemContent _fileSystem;

        #endregion

        #region Properties

        private ObservableCollection<TreeViewItemViewModel> _allCharts;
        public ObservableCollection<TreeViewItemViewModel> AllCharts
        {
            get { return _allCharts; }
            set
            {
                _allCharts = value;
                OnPropertyChanged("AllCharts");
            }
        }

        private ObservableCollection<TreeViewItemViewModel> _allChartlists;
        public ObservableCollection<TreeViewItemViewModel> AllChartlists
        {
            get { return _allChartlists; }
            set
            {
                _allChartlists = value;
                OnPropertyChanged("AllChartlists");
            }
        }

        #endregion

        #region Commands

        private readonly RelayCommand _createNewChartlistCommand;

        #endregion

        #region Command handlers

        private void CreateNewChartlistCommandHandler()
        {
            var chartlistsService = this.Services.GetServiceOrThrow<IChartlistsServices>();
            var coordinator = this.Services.GetServiceOrThrow<ICoordinator>();

            var task = chartlistsService.CreateNewDocumentAsync();
            // The continuation runs only if creation completed. A faulted or cancelled task, or a
            // null document, selects nothing.
            coordinator.ContinueOnUI(task, (newDoc) =>
            {
                if (newDoc != null)
                    OnlyExpandChartlist(newDoc);
            }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        #endregion

        // If a TreeView requests to show itself before the models are loaded,
        // it will wait until its loaded and recall SetSelectedChartlist
        private FilePathInfo _chartlistNeedsSelected = FilePathInfo.Empty;

        /// <summary>
        /// The chartlist editor constructor method
        /// </summary>
        public ChartlistEditorViewModel(IServiceProvider services, ChartlistEngineProxy engineProxy)
            : base(services)
        {
            _fileSystem = engineProxy.FileSystemContent;

            // A tree holding only LoadingChild counts as not yet loaded; RegenerateChildrenList
            // and SetSelectedChartlist both test for it.
            AllCharts = new ObservableCollection<TreeViewItemViewModel> { TreeViewItemViewModel.LoadingChild };
            AllChartlists = new ObservableCollection<TreeViewItemViewModel> { TreeViewItemViewModel.LoadingChild };
            _createNewChartlistCommand = new RelayCommand(CreateNewChartlistCommandHandler);

            // "Children" data builds the trees only when it is a sequence of directories; other
            // payloads are ignored.
            ModelPropertyChangedActions.Add("Children", o =>
            {
                if (o is IEnumerable<OnlineDirectoryInfo>)
                    RegenerateChildrenList((IEnumerable<OnlineDirectoryInfo>)o);
            });

            Coordinator.ScheduleOnModel(() =>
            {
                // The handler is attached in the same model callback, just before the request, so
                // the reply to it reaches ModelPropertyChanged.
                _fileSystem.PropertyChangedWithData += ModelPropertyChanged;
                _fileSystem.RequestForCopyOfData("Children");
            });
        }

        /// <summary> Setup all charts and all chartlists tree view lists </summary>
        public void RegenerateChildrenList(IEnumerable<OnlineDirectoryInfo> items)
        {
            // Generate ChartsTree
            if (AllCharts.Count == 1 && AllCharts[0] == TreeViewItemViewModel.LoadingChild)
            {
                // Each tree is built only once: after the placeholder is replaced, later Children
                // data does not rebuild it here. Both trees wrap the same root directories in
                // different view model types.
                AllCharts =
                    new ObservableCollection<TreeViewItemViewModel>(items
                        .Select(dir => new OnlineChartDirectoryViewModel(Services, dir, null)));
            }

            // Generate ChartlistsTree
            if (AllChartlists.Count == 1 && AllChartlists[0] == TreeViewItemViewModel.LoadingChild)
            {
                AllChartlists =
                    new ObservableCollection<TreeViewItemViewModel>(items
                        .Select(dir => new OnlineChartlistDirectoryViewModel(Services, dir, null)));
            }

            // A selection requested while the trees were loading is applied now that they exist.
            if (!FilePathInfo.IsPathEmpty(_chartlistNeedsSelected))
                SetSelectedChartlist(_chartlistNeedsSelected);
        }

        /// <summary> This is raised when a new Document is created - it expands and selects the new chartlist </summary>
        public void OnlyExpandChartlist(ChartlistDocument chartlist)
        {
            FilePathInfo path = FilePathInfo.Empty;

            // The path is read on the model thread and handed to the UI continuation through the
            // captured local, which is already set when the continuation runs.
            var task = Coordinator.ScheduleOnModel(() => path = chartlist.DocumentInfo.GuiFilePathInfo);

            Coordinator.ContinueOnUI(task, () => SetSelectedChartlist(path), TaskContinuationOptions.OnlyOnRanToCompletion);
        }    

        private void SetSelectedChartlist(FilePathInfo chartlist)
        {
            // While the chartlist tree is loading, only the latest requested path is kept; an
            // earlier pending path is overwritten.
            if (AllChartlists.Contains(TreeViewItemViewModel.LoadingChild))
            {
                _chartlistNeedsSelected = chartlist;
                return;
            }

            // Each root chartlist directory is asked to select the path; entries of any other type
            // are skipped.
            foreach (var cl in AllChartlists)
            {
                if (cl is OnlineChartlistDirectoryViewModel)
                {
                    var ccl = (cl as OnlineChartlistDirectoryViewModel);
                    ccl.SetSelectedItem(chartlist);
                }
            }
            // Clearing the pending path stops later Children data from selecting it again.
            _chartlistNeedsSelected = FilePathInfo.Empty;
        }

        #region Command properties

        /// <summary>
        /// Gets the command for showing the chart application.
        /// </summary>
        public ICommand ShowChartApplicationCommand
        {
            get { return this.Services.GetService<IChartingApplication>().ShellViewModel.ShowChartApplicationCommand; }
        }

        public ICommand CreateNewChartlistCommand
        {
            get { return _createNewChartlistCommand; }
        }

        #endregion

        private bool _disposed;

        protected override void Dispose(bool disposing)
        {
            // Repeat calls return at once.
            if (_disposed)
                return;

            if (disposing)
            {
                // Detach ChartlistEditorViewModel local listener
                Coordinator.ScheduleOnModel((() =>
                {
                    _fileSystem.PropertyChangedWithData -= ModelPropertyChanged;
                }));
            }

            _disposed = true;
        }
    }
}
