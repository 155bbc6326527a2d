using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.IO;
using BelreVo.Platform.Application.ICS.Model.Documents;
using BelreVo.Platform.Application.ICS.Application.Panes.Projects;

namespace BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane
{
    /// <summary>This is the bottom class in the class family of all tree items.  This one represents a ChartlistGroup and has children.</summary>
    internal class ChartlistTreeGroupViewModel : ChartlistTreeFolderBaseViewModel
    {
        /// <summary>Chartlist group</summary>
        private readonly ChartlistInternalGroup _group;

        /// <summary>
        /// Set after the first dispose so a second call does not unsubscribe from the group or
        /// dispose the base again.
        /// </summary>
        private bool _isDisposed;

        /// <summary>Initializes a new instance of the <see cref="ChartlistTreeGroupViewModel"/> class.
        /// Use proper constructor, nothing should be a problem during constructor.</summary>
        /// <param name="services">Dependency Injecting Ioc container. MUST NOT BE NULL (use ensureservicescontainer)</param>
        /// <param name="group">Tecnhical chartlist item this proxy represents</param>
        /// <param name="parentVM">Parent View model for this item</param>
        internal ChartlistTreeGroupViewModel(IServiceProvider services, ChartlistInternalGroup group, TreeViewItemViewModel parentVM)
            : base(services, parentVM)
        {
            // The group is captured by the model-thread handlers below, so a null here would only
            // fail later on the model thread.
            if (group == null)
            {
                throw new ArgumentNullException("group");
            }

            this._group = group;

            // The model replies to "Children" with null when loading failed; the tree then shows a
            // single load-error child instead of an empty folder.
            _modelPropertyChangedActions.Add("Children", obj =>
                {
                    if (obj == null)
                    {
                        this.Children = new ObservableCollection<TreeViewItemViewModel> { TreeViewItemViewModel.LoadErrorChild };
                    }
                    else
                    {
                        var list = obj as IEnumerable<ChartlistInternalItem>;
                        if (list == null)
                        {
                            // Any payload that is not a sequence of chartlist items breaks the
                            // model contract, so it is rejected rather than shown as empty.
                            throw new ArgumentException("Children");
                        }

                        this.RegenerateChildrenList(list);
                    }
                });

            // Subscribing and requesting data run on the model thread; the handler is attached
            // before the requests so their replies are not missed.
            this.Coordinator.ScheduleOnModel(() =>
                {
                    this._group.PropertyChangedWithData += this.ModelPropertyChanged;
                    this._group.RequestForCopyOfData(LabelPropertyName);
                    this._group.RequestForCopyOfData("Children");
                },
                TaskCreationOptions.None);
        }

        /// <summary>Schedule model for loading children</summary>
        /// <returns>Task that can be awaited</returns>
        public override Task LoadChildrenAsync()
        {
            // Asks for a fresh copy of the children; the reply comes back through the "Children"
            // handler, not through this task's result.
            return Coordinator.ScheduleOnModel(() => this._group.RequestForCopyOfData("Children"), TaskCreationOptions.None);
        }

        /// <summary>Creates view models of the children and sets them as children for this view model</summary>
        /// <param name="newList">List of tecnhical view models</param>
        private void RegenerateChildrenList(IEnumerable<ChartlistInternalItem> newList)
        {
            // A new collection is built and assigned in one step, so bindings see one replacement
            // instead of many single adds.
            ObservableCollection<TreeViewItemViewModel> list = new ObservableCollection<TreeViewItemViewModel>();
            foreach (var internalModel in newList)
            {
                // Existing child view models are reused for models already shown, which keeps
                // their expansion and selection state.
                TreeViewItemViewModel vm = this.GetItemViewModelFromModel(internalModel);
                if (vm == null)
                {
                    // New internalModel
                    if (internalModel is ChartlistInternalChart)
                    {
                        var chartModel = internalModel as ChartlistInternalChart;
                        vm = new ChartlistTreeInternalChartViewModel(this.Services, chartModel, this);
                    }
                    else if (internalModel is ChartlistInternalGroup)
                    {
                        var innerGroupModel = internalModel as ChartlistInternalGroup;
                        vm = new ChartlistTreeGroupViewModel(this.Services, innerGroupModel, this);
                    }
                    else
                    {
                        // Only charts and groups may appear in a chartlist group; any other item
                        // type is treated as bad data.
                        throw new InvalidDataException();
                    }
                }

                list.Add(vm);
            }

            this.Children = list;
            this.SetVisibility();

            // A selection asked for while the children were still loading is replayed now that
            // they exist.
            if (!FilePathInfo.IsPathEmpty(this._chartNeedsSelected))
            {
                this.SetSelectedChart(this._chartNeedsSelected);
            }
        }

        /// <summary>Selects a chart depending on the passed uri.
        /// If the children are not loaded - ask the model and wait for onModelPropertyChanged call before proceeding.</summary>
        /// <param name="path">The path to the chartlists (or chart) this chartlist represents</param>
        public override void SetSelectedChart(FilePathInfo path)
        {
            // The request is kept so it can be replayed when the children arrive.
            this._chartNeedsSelected = path;

            // The placeholder child means the children are not loaded yet; the request waits for
            // the model's "Children" reply.
            if (this.HasDummyChild)
            {
                // wait for the model
                return;
            }

            // Every child gets the request; each child decides by itself whether the path is its
            // own.
            foreach (var child in this.Children)
            {
                var childWithAddress = child as ChartlistTreeBaseViewModel;
                if (childWithAddress != null)
                {
                    childWithAddress.SetSelectedChart(path);
                }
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
                this.Coordinator.ScheduleOnModel(() => this._group.PropertyChangedWithData -= this.ModelPropertyChanged, TaskCreationOptions.None);
            }

            this._isDisposed = true;
        }

        /// <summary>Checks if this viewModel represents the passed model</summary>
        /// <param name="model">Model object</param>
        /// <returns>True - if this viewModel represents the passed model</returns>
        public override bool ModelIsSameAs(object model)
        {
            // Compares by reference; reusing child view models depends on this identity test.
            return this._group == model;
        }
    }
}
