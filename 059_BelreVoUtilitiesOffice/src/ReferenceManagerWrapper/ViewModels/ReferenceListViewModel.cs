using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.ReferenceManagerWrapper.Models;

namespace BelreVo.Utilities.Office.ReferenceManagerWrapper.ViewModels
{
    /// <summary>
    /// This class represents a list of reference view models.
    /// </summary>
    public class ReferenceListViewModel : ViewModelBase
    {
        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="ReferenceListViewModel" /> class.
        /// </summary>
        public ReferenceListViewModel() : this(null) { }

        /// <summary>
        /// Initializes a new instance of the <see cref="ReferenceListViewModel" /> class.
        /// </summary>
        /// <param name="referenceVmCollection">The reference vm collection.</param>
        public ReferenceListViewModel(IEnumerable<ReferenceViewModel> referenceVmCollection)
        {
            // The collection is copied, so later changes to referenceVmCollection do not affect
            // ReferenceList.
            ReferenceList = referenceVmCollection == null ? 
                new ObservableCollection<ReferenceViewModel>() : 
                new ObservableCollection<ReferenceViewModel>(referenceVmCollection);
            this.ReferenceUpdateInfo = new ReferenceUpdateInformation();
            foreach (ReferenceViewModel reference in this.ReferenceList)
            {
                reference.DeletedReference += RemoveReference;
                reference.EditedReference += EditReference;
            }
        }
        #endregion Constructor

        #region Public Properties

        /// <summary>
        /// The collection of reference view models .
        /// </summary>
        public ObservableCollection<ReferenceViewModel> ReferenceList { get; set; }

        /// <summary>
        /// Gets the reference update info.
        /// </summary>
        /// <value> The reference update information. </value>
        public ReferenceUpdateInformation ReferenceUpdateInfo { get; private set; }

        #endregion Public Properties

        /// <summary>
        /// Determines whether the specified name is a reference within the reference manager or not.
        /// </summary>
        /// <param name="name">The reference name.</param>
        /// <param name="resultReference">The matched reference with the name or an empty Reference.</param>
        /// <returns>A boolean value result.</returns>
        public bool TryFindReference(string name, out ReferenceViewModel resultReference)
        {
            // Culture-sensitive and case-insensitive. If several names differ only in case, the
            // first one in list order is returned.
            resultReference = this.ReferenceList.FirstOrDefault(
                reference => string.Equals(reference.Name, name, System.StringComparison.CurrentCultureIgnoreCase));
            return resultReference != null;
        }

        #region Reference Item Functions

        /// <summary>
        /// Sets or gets the selected reference item.
        /// </summary>
        /// <value> The selected reference item. </value>
        private ReferenceViewModel _selectedReference;
        public ReferenceViewModel SelectedReference
        {
            get { return _selectedReference; }
            set
            {
                // A null assignment is ignored, so once a reference has been selected the
                // selection can change but never be cleared.
                if (value == null) {
							return;
				}
                _selectedReference = value;
            }
        }

        /// <summary>
        /// Adds a new reference.
        /// </summary>
        /// <param name="referenceVm">Reference view model.</param>
        /// <param name="frontInsert">Insertion into the front of the collection list or not.</param>
        public void AddReference(ReferenceViewModel referenceVm, bool frontInsert = false)
        {
            // Subscribes before inserting so that the new item's edits and deletions are logged
            // from the start.
            referenceVm.DeletedReference += RemoveReference;
            referenceVm.EditedReference += EditReference;

            if (frontInsert)
            {
                ReferenceList.Insert(0, referenceVm);
            }
            else
            {
                ReferenceList.Add(referenceVm);
            }

            // The Create entry is logged whether the item went to the front or to the end.
            this.ReferenceUpdateInfo.Updates.Add(
                new ReferenceUpdate(ReferenceUpdate.UpdateTypes.Create, referenceVm.Reference));
        }

        /// <summary>
        /// Removes the specified reference from the reference list with <see cref="ReferenceViewModel.DeletedReference"/>
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="args">Arguments containing the <see cref="Models.ReferenceModel"/> that is to be deleted.</param>
        public void RemoveReference(object sender, DeleteEventArgs args)
        {
            // Unsubscribes first so that the removed item stops feeding this log. Remove is a
            // no-op when the item is absent, but a Delete entry is still logged.
            args.DeletedReference.DeletedReference -= RemoveReference;
            args.DeletedReference.EditedReference -= EditReference;

            ReferenceList.Remove(args.DeletedReference);
            this.ReferenceUpdateInfo.Updates.Add(
                new ReferenceUpdate(ReferenceUpdate.UpdateTypes.Delete, args.DeletedReference.Reference));
        }

        /// <summary>
        /// Edits the specified reference in the reference list with <see cref="ReferenceViewModel.EditedReference"/>
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="args">Arguments containing the <see cref="Models.ReferenceModel"/> that is to be edited.</param>
        public void EditReference(object sender, EditEventArgs args)
        {
            // The log grows on every edit, so one reference edited several times produces several
            // Modify entries.
            this.ReferenceUpdateInfo.Updates.Add(new ReferenceUpdate(
                ReferenceUpdate.UpdateTypes.Modify, args.NewReference, args.PreviousReference));
        }
        #endregion Reference Item Functions

		/// <summary>
		/// Used to clear logged updates during the current session for this ReferenceList.
		/// </summary>
		public void ClearUpdateLogs()
		{
			if (this.ReferenceUpdateInfo.Updates.Count > 0)
			{
				this.ReferenceUpdateInfo.Updates.Clear();
			}
		}

		/// <summary>
		/// Handles the custom dispose and clean up of the view model.
		/// </summary>
		protected override void OnDispose()
		{
            // Detaches and disposes each item before clearing the list. After disposal
            // ReferenceList and ReferenceUpdateInfo are null, and any further call on this
            // instance throws.
            foreach (ReferenceViewModel reference in this.ReferenceList)
            {
				reference.DeletedReference -= RemoveReference;
				reference.EditedReference -= EditReference;
				reference.Dispose();
			}
		    this.ReferenceList.Clear();
            this.ReferenceList = null;
		    this.ReferenceUpdateInfo = null;

			base.OnDispose();
		}
	}
}
