using System.Collections.Generic;
using System.Collections.ObjectModel;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;
using BelreVo.Utilities.Office.ReferenceManagerWrapper.ViewModels;
using BelreVo.Utilities.Office.ReferenceManagerWrapper.Models;

namespace BelreVo.COIWidgets.CoiHook.ReferenceManagerDialog
{
    /// <summary>
    ///  This is a container class that will represent a collection of ReferenceViewModels that ReferenceManagerDialog needs.  
    /// </summary>
    public class ReferenceListViewModel : ViewModelBase     
    {
        /// <summary>
        /// Holds every add, delete and modify made in this dialog session, in the order they
        /// happened; nothing reaches the store until the owner replays this list.
        /// </summary>
        public ReferenceUpdateInformation ReferenceUpdateInfo 
        {
            get;
            private set;
        }

        public ObservableCollection<ReferenceViewModel> ReferenceList 
        {
            get;
            private set;
        }

        public ReferenceListViewModel()
        {
            ReferenceList = new ObservableCollection<ReferenceViewModel>();
            ReferenceUpdateInfo = new ReferenceUpdateInformation();
        }

        /// <summary>
        /// Only view models passed here or through AddReference get delete and edit handlers; items
        /// added to ReferenceList by any other route go untracked.
        /// </summary>
        public ReferenceListViewModel(IEnumerable<ReferenceViewModel> referenceVmCollection)
        {
            ReferenceList = referenceVmCollection == null ? new ObservableCollection<ReferenceViewModel>() : new ObservableCollection<ReferenceViewModel>(referenceVmCollection);
            ReferenceUpdateInfo = new ReferenceUpdateInformation();

            // Subscribe to delete and edit events on any of the ReferenceViewModels.  This will let up keep track of the old references for updates
            foreach (var reference in ReferenceList)
            {
                reference.DeletedReference += DeleteReference;
                reference.EditedReference += EditReference;
            }
        }

        public void AddReference(ReferenceViewModel referenceVm)
        {
            if (referenceVm == null || ReferenceList == null)
            {
                return;
            }

            // Subscribing before adding means a later delete or edit of this item is recorded as
            // an update.
            referenceVm.DeletedReference += DeleteReference;
            referenceVm.EditedReference += EditReference;
            ReferenceList.Add(referenceVm);

            // Send update event to initiate UI refresh as well as store reference, Ref manager dialog and data files will be updated when user selects save.
            ReferenceUpdateInfo.Updates.Add(new ReferenceUpdate(ReferenceUpdate.UpdateTypes.Create, referenceVm.Reference, null));
        }

        private void DeleteReference(object sender, DeleteEventArgs args)
        {
            if (args == null || args.DeletedReference == null || ReferenceList == null)
            {
                return;
            }

            // Unsubscribing before Dispose keeps the removed view model from holding this list
            // alive or raising into it again.
            args.DeletedReference.DeletedReference -= DeleteReference;
            args.DeletedReference.EditedReference -= EditReference;
            ReferenceList.Remove(args.DeletedReference);

            // Send update event to initiate UI refresh as well as delete reference
            ReferenceUpdateInfo.Updates.Add(new ReferenceUpdate(ReferenceUpdate.UpdateTypes.Delete, args.DeletedReference.Reference, null));
            // Dispose of viewmodels once they are deleted
            args.DeletedReference.Dispose();
        }

        /// <summary>
        /// Modify entries keep the previous reference so the store can be addressed by the old name
        /// even if the name changed.
        /// </summary>
        private void EditReference(object sender, EditEventArgs args)
        {
            if (args == null || args.PreviousReference == null || args.NewReference == null)
            {
                return;
            }

            // Send update event to initiate UI refresh as well as modify reference
            ReferenceUpdateInfo.Updates.Add(new ReferenceUpdate(ReferenceUpdate.UpdateTypes.Modify, args.NewReference, args.PreviousReference));
        }

        /// <summary>
        /// Disposes every remaining view model and nulls the list, so any later AddReference or
        /// DeleteReference call returns early.
        /// </summary>
        protected override void OnDispose()
        {
            foreach (var reference in ReferenceList)
            {
                reference.DeletedReference -= DeleteReference;
                reference.EditedReference -= EditReference;
                reference.Dispose();
            }
            ReferenceList.Clear();
            ReferenceList = null;

            base.OnDispose();
        }
    }
}
