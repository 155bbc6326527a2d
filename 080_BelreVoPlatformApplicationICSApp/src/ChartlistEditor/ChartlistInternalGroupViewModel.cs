/*
 * Presents one group inside a chartlist as a tree node. It keeps the node's label and child list
 * in step with the model group, and sends edits (rename, add charts, delete, add group) back to
 * that model. Model work is queued through Coordinator.ScheduleOnModel. Results are handled in
 * Coordinator.ContinueOnUI continuations, which run only if the model task ran to completion, and
 * usually end by saving the root chartlist. The constructor subscribes to PropertyChangedWithData
 * before asking for copies of the label and children, so the answers come back through
 * ModelPropertyChanged. Child view models are reused across rebuilds by matching them against the
 * model items.
 */
using System;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Application.Services;

using BelreVo.Platform.Application.ICS.Model.Documents;

namespace BelreVo.Platform.Application.ICS.Application.ChartlistEditor
{
    using PanesDotChartsPane = Panes.ChartsPane;

    internal class ChartlistInternalGroupViewModel : ChartlistInternalItemViewModel, ChartlistInternalHierarchy
    {

        public ChartlistInternalGroup Group
        {
            get { return _item as ChartlistInternalGroup; }
        }

        public ChartlistItemsWithChildren ModelItemWithChildren
        {
            get { return this.Group; }
        }


        /// <summary>
        /// Renaming is optimistic: the new text shows at once, and the parent's RenameChildGroup
        /// result decides whether it stays. For example, renaming "A" to "B" when the model reports
        /// an error shows a dialog, yields false, and sets the label back to "A".
        /// </summary>
        public override string Label
        {
            get
            { return _label.Value; }
            set
            {
                if (_label.Value == value) return;

                string oldValue = _label.Value;
                _label.Value = value;

                var renameTask = ItemParent.RenameChildGroup(Group, value);
                // OnlyOnRanToCompletion means the label is only reverted when the rename task
                // completed; a faulted or cancelled task leaves the new text in place.
                Coordinator.ContinueOnUI(renameTask, () =>
                {
                    if (!renameTask.Result)
                        _label.Value = oldValue;
                }, TaskContinuationOptions.OnlyOnRanToCompletion);
            }
        }

        public ICommand DeleteGroupCommand
        {
            get { return _deleteGroupCommand; }
        }


        private bool _isDisposed;
        private readonly GalaSoft.MvvmLight.Command.RelayCommand _deleteGroupCommand;


        public ChartlistInternalGroupViewModel(IServiceProvider services, ChartlistInternalGroup group, PanesDotChartsPane.TreeViewItemViewModel parent)
            : base(services, group, parent, true)
        {
            // Each "Children" update from the model replaces the whole child list, and values that
            // are not item sequences are ignored.
            ModelPropertyChangedActions.Add("Children", o =>
            {
                var list = o as IEnumerable<ChartlistInternalItem>;
                if (list != null)
                    RegenerateChildrenList(list);
            });

            // Replaces whatever handler is registered under LabelPropertyName. Model-driven label
            // updates then go through base.Label instead of the overridden setter, which would
            // send the same name back to the model as a rename.
            _modelPropertyChangedActions.Remove(LabelPropertyName);
            _modelPropertyChangedActions.Add(LabelPropertyName, obj =>
            {
                string text = obj as string;
                if (text == null)
                    throw new ArgumentException(LabelPropertyName);

                SetLabelWithoutCallRenameToModel(text);
            });

            _deleteGroupCommand = new GalaSoft.MvvmLight.Command.RelayCommand(DeleteMyself);

            // Subscribing comes before the two requests so that the copies the model sends back
            // are received by ModelPropertyChanged.
            Coordinator.ScheduleOnModel(() =>
            {
                Group.PropertyChangedWithData += ModelPropertyChanged;
                Group.RequestForCopyOfData(LabelPropertyName);
                //Tell the model to give us a copy of the child list.
                Group.RequestForCopyOfData("Children");
            });
        }


        /// <summary>
        /// Sets the label on the base class only, which skips the rename round trip in the
        /// override.
        /// </summary>
        private void SetLabelWithoutCallRenameToModel(string label)
        {
            base.Label = label;
        }

        /// <summary>
        /// Builds a fresh collection and assigns it once. Existing view models are reused when
        /// GetItemViewModelFromModel finds one; new ones are created only for charts, and any other
        /// item without an existing view model is left out.
        /// </summary>
        private void RegenerateChildrenList(IEnumerable<ChartlistInternalItem> items)
        {
            ObservableCollection<PanesDotChartsPane.TreeViewItemViewModel> newChildrenList = new ObservableCollection<PanesDotChartsPane.TreeViewItemViewModel>();
            foreach (ChartlistInternalItem item in items)
            {
                PanesDotChartsPane.TreeViewItemViewModel viewmodel = GetItemViewModelFromModel(item);
                if (viewmodel==null && item is ChartlistInternalChart)
                {
                    viewmodel = new ChartlistInternalChartViewModel(this.Services, item as ChartlistInternalChart, this);
                }
                if (viewmodel!=null)
                    newChildrenList.Add(viewmodel);
            }
            Children = newChildrenList;
        }


        public override Task LoadChildrenAsync()
        {
            return Coordinator.ScheduleOnModel(() =>
            {
                //Tell the model to give us a copy of the child list.
                Group.RequestForCopyOfData("Children");
            });
        }
        /// <summary>
        /// The paths are copied into a List before scheduling, so the model work reads a fixed
        /// snapshot and does not re-run the Select over the caller's sequence later.
        /// </summary>
        public void AddCharts(IEnumerable<OnlineChartViewModel> items)
        {
            // We don't really need to pass the view-model around ... we just need the file path.
            IEnumerable<BelreVo.Platform.Application.ICS.IO.FilePathInfo> paths = new List<BelreVo.Platform.Application.ICS.IO.FilePathInfo>(items.Select((item) => { return item.ItemPath; }));
            // Written by the model work and read in the UI continuation, which runs only after
            // that work has finished.
            bool needsSave = false;
            var task=Coordinator.ScheduleOnModel(() =>
            {
                needsSave = Group.AddCharts(paths);
            });
            Coordinator.ContinueOnUI(task, () =>
            {
                if (needsSave)
                    GetRootChartlist().SaveChartlist();
            }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        public void DeleteElement(ChartlistInternalItem item)
        {
            var task = Coordinator.ScheduleOnModel(() =>
            {
                Group.DeleteElement(item);
            });
            Coordinator.ContinueOnUI(task, () =>
            {
                GetRootChartlist().SaveChartlist();
            }, TaskContinuationOptions.OnlyOnRanToCompletion);
        }

        /// <summary>
        /// The new group starts with an empty name.
        /// </summary>
        public void AddGroup()
        {
            Exception error = null;
            Coordinator.ScheduleOnModel(() =>
            {
                Group.AddNewGroup(string.Empty, ref error);
            });
        }

        /// <summary>
        /// The model reports problems through the captured error, which is checked in the UI
        /// continuation. An error shows the document error dialog for the root chartlist's path and
        /// returns false. Success saves the chartlist and returns true. The Label setter uses this
        /// result to decide whether to revert.
        /// </summary>
        public Task<bool> RenameChildGroup(ChartlistInternalGroup group, string newName)
        {
            Exception error = null;
            var task = Coordinator.ScheduleOnModel(() =>
            {
                Group.RenameChildGroup(group, newName, ref error);
            });

            return Coordinator.ContinueOnUI<bool>
            (
                task,
                () =>
                {
                    if (error!=null)
                    {
                        Services.GetService<IDialogServices>().LaunchDocumentErrorHandlingDialog(GetRootChartlist().ItemPath, error, null);
                        return false;
                    }
                    GetRootChartlist().SaveChartlist();
                    return true;
                }
                , TaskContinuationOptions.OnlyOnRanToCompletion
            );
        }


        /// <summary>
        /// Online charts may be dropped onto a group even where the base rules would refuse them;
        /// every other item type falls through to the base checks.
        /// </summary>
        public override bool AllowDropType(PanesDotChartsPane.TreeViewItemViewModel item)
        {
            if (item is OnlineChartViewModel)
                return true;
            return base.AllowDropType(item);
        }


        public override bool ModelIsSameAs(object model)
        {
            return model == this.Group;
        }



        /// <summary>
        /// The _isDisposed flag makes repeated calls do nothing. The model-side unsubscribe mirrors
        /// the subscription made in the constructor and is queued the same way.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (_isDisposed)
                return;
            if (disposing)
            {
                base.Dispose(disposing);

                Coordinator.ScheduleOnModel(() =>
                {
                    Group.PropertyChangedWithData -= ModelPropertyChanged;
                });

            }
            _isDisposed = true;
        }
    }
}
