using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.OnlineFileSystem;
using BelreVo.Platform.Application.ICS.Application.Panes.Projects;

namespace BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane
{
    /// <summary>This is the bottom class in the class family of all tree items. This one represents both folders and root folders</summary>
    internal class ChartlistTreeDirectoryViewModel : ChartlistTreeFolderBaseViewModel
    {
        /// <summary>Directory model.
        /// This querry will be replaced by the file open dialog quickly.
        /// Let's be very careful with it, one model for the whole runtime,
        /// it won't be disposed at the end.</summary>
        private readonly OnlineDirectoryInfo _directory;

        /// <summary>Path that this viewModel represents</summary>
        private FilePathInfo _folderPath;

        /// <summary>
        /// Set after the first dispose so a second call does not unsubscribe from the directory or
        /// dispose the base again.
        /// </summary>
        private bool _isDisposed;

        /// <summary>Initializes a new instance of the <see cref="ChartlistTreeDirectoryViewModel"/> class.
        /// Use proper constructor, nothing should be a problem during constructor.</summary>
        /// <param name="services">Dependency Injecting Ioc container. MUST NOT BE NULL (use ensureservicescontainer)</param>
        /// <param name="dir">model representing the file system folder</param>
        /// <param name="parentVM">Parent View model for this item</param>
        internal ChartlistTreeDirectoryViewModel(IServiceProvider services, OnlineDirectoryInfo dir, TreeViewItemViewModel parentVM)
            : base(services, parentVM)
        {
            if (dir == null)
            {
                throw new ArgumentNullException("dir");
            }

            this._directory = dir;
            // Stays empty until the model answers "Path"; until then selection requests are only
            // stored.
            this._folderPath = FilePathInfo.Empty;

            _modelPropertyChangedActions.Add("Children", obj =>
                {
                    if (obj == null)
                    {
                        // A null "Children" reply means loading failed, so a single load-error
                        // child is shown.
                        this.Children = new ObservableCollection<TreeViewItemViewModel> { TreeViewItemViewModel.LoadErrorChild };
                    }
                    else
                    {
                        var list = obj as IEnumerable<OnlineFileSystemItemInfo>;

                        if (list == null)
                        {
                            throw new ArgumentException("Children");
                        }

                        this.RegenerateChildrenList(list);
                    }
                });

            // The folder path comes from the model, not the constructor. A selection held back
            // while the path was unknown is replayed once the path arrives.
            _modelPropertyChangedActions.Add("Path", obj =>
                {
                    this._folderPath = (FilePathInfo)obj;
                    this.Label = this._folderPath.FolderName;

                    if (!FilePathInfo.IsPathEmpty(this._chartNeedsSelected))
                    {
                        this.SetSelectedChart(this._chartNeedsSelected);
                    }
                });

            this.Coordinator.ScheduleOnModel(() =>
                {
                    this._directory.PropertyChangedWithData += this.ModelPropertyChanged;
                    // Only the path is requested here; children load later through
                    // LoadChildrenAsync, for example when the folder is expanded or a selection
                    // needs them.
                    this._directory.RequestForCopyOfData("Path");
                },
                TaskCreationOptions.None);
        }

        /// <summary>Schedule model for loading children</summary>
        /// <returns>Task that can be awaited</returns>
        public override Task LoadChildrenAsync()
        {
            return Coordinator.ScheduleOnModel(
                () =>
                {
                    // send request with force = false: if there's already a request in progress, return without depth in that progress
                    this._directory.LoadDirectoryContent(false);
                },
                TaskCreationOptions.None);
        }

        /// <summary>Creates view models of the children and sets them as children for this view model</summary>
        /// <param name="newList">List of tecnhical view models</param>
        private void RegenerateChildrenList(IEnumerable<OnlineFileSystemItemInfo> newList)
        {
            ObservableCollection<TreeViewItemViewModel> list = new ObservableCollection<TreeViewItemViewModel>();
            foreach (var internalModel in newList)
            {
                TreeViewItemViewModel vm = this.GetItemViewModelFromModel(internalModel);
                if (vm == null)
                {
                    // New internalModel
                    if (internalModel is OnlineFileInfo)
                    {
                        var innerfileModel = internalModel as OnlineFileInfo;
                        // Only files with the chart signature become tree items; other files leave
                        // vm null and are skipped below.
                        if (innerfileModel.GuiFilePathInfo.Signature == ".ICS_CHART")
                        {
                            vm = new ChartlistTreeOnlineChartViewModel(this.Services, innerfileModel, this);
                        }
                    }
                    else if (internalModel is OnlineDirectoryInfo)
                    {
                        var innerdirModel = internalModel as OnlineDirectoryInfo;
                        vm = new ChartlistTreeDirectoryViewModel(this.Services, innerdirModel, this);
                    }
                    else
                    {
                        // A folder may only hold files and directories; any other item type is
                        // treated as bad data.
                        throw new InvalidDataException();
                    }
                }

                if (vm != null)
                {
                    list.Add(vm);
                }
            }

            this.Children = list;
            this.SetVisibility();

            // Replaying also needs the folder path, because SetSelectedChart returns early while
            // the path is empty.
            if (!FilePathInfo.IsPathEmpty(this._chartNeedsSelected) && !FilePathInfo.IsPathEmpty(this._folderPath))
            {
                this.SetSelectedChart(this._chartNeedsSelected);
            }
        }

        /// <summary>Selects a chart depending on the passed uri.
        /// If the children are not loaded - ask the model and wait for onModelPropertyChanged call before proceeding.</summary>
        /// <param name="path">The path to the chartlists (or chart) this chartlist represents</param>
        public override void SetSelectedChart(FilePathInfo path)
        {
            this._chartNeedsSelected = path;

            // Without its own path this folder cannot tell whether the request lies under it, so
            // it only stores it.
            if (FilePathInfo.IsPathEmpty(this._folderPath))
            {
                return;
            }

            // A path outside this folder clears the request, so later reloads here do not retry
            // it.
            if (!FilePathInfo.IsSubPath(this._folderPath, path))
            {
                this._chartNeedsSelected = FilePathInfo.Empty;
                return;
            }

            // load children if appropriate
            if (this.HasDummyChild)
            {
                // Loading is not awaited; the "Children" reply calls RegenerateChildrenList, which
                // replays the stored request.
                this.LoadChildrenAsync();
                return;
            }

            // check all children
            foreach (var child in this.Children)
            {
                var childWithAddress = child as ChartlistTreeBaseViewModel;
                if (childWithAddress != null)
                {
                    childWithAddress.SetSelectedChart(path);
                }
            }

            // For example, a request for /A/B/x.chart matches the folder /A/B. Only there can a
            // chart child be the target; deeper folders passed the request on above.
            if (GuiPath.IsPathEquivalent(this._chartNeedsSelected.ParentPath, this._folderPath))
            {
                // This is the level of the requested chart
                bool isAlreadyTheSelectedChart =
                    this.Children.OfType<ChartlistTreeOnlineChartViewModel>()
                    .Any(child => child.IsSelected);
                // The request is dropped once a chart here is selected; otherwise it stays so a
                // later children reload can try again.
                if (isAlreadyTheSelectedChart)
                {
                    // The requested chart has been found, and we're done
                    this._chartNeedsSelected = FilePathInfo.Empty;
                }
                else
                {
                    // There is no chart in this folder with the requested path name
                    // continue to search other branches
                }
            }
            else
            {
                // The requested chart may be in other branches, don't stop the search yet
                this._chartNeedsSelected = FilePathInfo.Empty;
            }
        }

        /// <summary>Dispose method as described by the Dispose pattern</summary>
        /// <param name="disposing">Indicates whether this is an explicit dispose call or a finalizer call</param>
        protected override void Dispose(bool disposing)
        {
            if (this._isDisposed)
            {
                return;
            }

            if (disposing)
            {
                base.Dispose(disposing);
                // Unsubscribing is scheduled on the model thread, the same thread that added the
                // handler.
                this.Coordinator.ScheduleOnModel(() => this._directory.PropertyChangedWithData -= this.ModelPropertyChanged, TaskCreationOptions.None);
            }

            this._isDisposed = true;
        }

        /// <summary>Checks if this viewModel represents the passed model</summary>
        /// <param name="model">Model object</param>
        /// <returns>True - if this viewModel represents the passed model</returns>
        public override bool ModelIsSameAs(object model)
        {
            // Compares by reference; reusing child view models depends on this identity test.
            return this._directory == model;
        }
    }
}
