/*
 * Wraps a ReferenceModel for binding and carries out edits and deletions. Each operation calls the
 * wrapper directly when no handler is subscribed to its event. Otherwise it only raises that event
 * with the old and new state and does not call the wrapper. Name, Value and Description write
 * through to the wrapped model and raise change notifications.
 */
using System;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.ReferenceManagerWrapper.Models;

namespace BelreVo.Utilities.Office.ReferenceManagerWrapper.ViewModels
{
	/// <summary>
	/// Generic view model for  the Reference class
	/// </summary>
	public class ReferenceViewModel: ViewModelBase
	{
		private readonly IReferenceManagerWrapper _referenceManagerWrapperInstance;

		private ReferenceModel _reference;
		/// <summary>
		/// Returns the wrapped model itself, so changes made through this view model show up in it.
		/// </summary>
		public ReferenceModel Reference
		{
			get { return _reference; }
		}
		public string Name
		{
			get
			{
				return Reference.Name;
			}
			private set
			{
				Reference.Name = value;
				OnPropertyChanged("Name");
			}
		}
		public string Value
		{
			get
			{
				return Reference.Value;
			}
			private set
			{
				Reference.Value = value;
				OnPropertyChanged("Value");
				// DisplayValue depends on Value, so its change is announced too.
				OnPropertyChanged("DisplayValue");
			}
		}

        /// <summary>
        /// Textbox can be blank and function as an empty string in an emf, which is same as the default value
        /// This property is a display property for views, whereas the Value property is the value sent
        /// to AddReference on the ReferenceManagerWrapper
        /// </summary>
        public string DisplayValue
        {
            // A blank or whitespace-only value is shown as the word "Default".
            get
            {
                if (!String.IsNullOrWhiteSpace(Value))
                {
                    return Value;
                }
                else
                {
                    return "Default";
                }
            }
        }
        public string Description
		{
			get
			{
				return Reference.Description;
			}
			private set
			{
				Reference.Description = value;
				OnPropertyChanged("Description");
			}
		}

		public ReferenceViewModel(IReferenceManagerWrapper referenceManagerWrapperInstance, ReferenceModel newReference = null)
		{
			_referenceManagerWrapperInstance = referenceManagerWrapperInstance;
			// Without a model, an empty one is created so the getters have something to read.
			_reference = newReference ?? new ReferenceModel("", "", "");
		}

        #region Edit
        /// <summary>
        /// An empty newName keeps the current name, while value and description are always
        /// overwritten. For example, with name "SALES", EditReference("", "5") keeps "SALES" and
        /// sets the value to "5".
        /// </summary>
        public void EditReference(string newName, string newValue, string newDescription = "")
		{
			// The snapshot is taken before the setters run, so it keeps the pre-edit values.
			ReferenceModel oldReference = new ReferenceModel(Name, Value, Description);

			if (!string.IsNullOrEmpty(newName))
			{
				Name = newName.ToUpper();
			}

			Value = newValue;
			Description = newDescription;

			EditReference(oldReference);
		}

        public event EventHandler<EditEventArgs> EditedReference;
		private void EditReference(ReferenceModel oldReference)
		{
			// With no subscriber the wrapper is called, with an empty new name when the name did
			// not change.
			if (EditedReference == null)
			{
				// Edit method of Wrapper updates all active objects.
				_referenceManagerWrapperInstance.ModifyReference(oldReference.Name, this.Value, oldReference.Name == this.Name? "" : this.Name, this.Description);
			}
			else
			{
				var args = new EditEventArgs();
				args.PreviousReference = oldReference;
				// NewReference is the wrapped model itself, not a copy.
				args.NewReference = this.Reference;

				OnEditedReference(args);
			}
		}
		private void OnEditedReference(EditEventArgs e)
		{
			if (EditedReference != null)
			{
				EditedReference(this, e);
			}
		}
		#endregion

		#region Delete
		public event EventHandler<DeleteEventArgs> DeletedReference;
		public void DeleteReference()
		{
			if (DeletedReference == null)
			{
				// Delete method of Wrapper updates all active objects.
				_referenceManagerWrapperInstance.DeleteReference(this.Name);
				// Disposal happens only on this direct path; a subscriber receives the view model
				// undisposed.
				Dispose();
			}
			else
			{
				var args = new DeleteEventArgs();
				args.DeletedReference = this;

				OnDeletedReference(args);
			}
		}
		private void OnDeletedReference(DeleteEventArgs e)
		{
			if (DeletedReference != null)
			{
				DeletedReference(this, e);
			}
		}
		#endregion
		public override string ToString()
		{
			return Reference.ToString();
		}
		protected override void OnDispose()
		{
			_reference = null;
			base.OnDispose();
		}
	}
	public class EditEventArgs : EventArgs
	{
		public ReferenceModel NewReference { get; set; }
		public ReferenceModel PreviousReference { get; set; }
	}
	public class DeleteEventArgs : EventArgs
	{
		public ReferenceViewModel DeletedReference { get; set; }
	}
}
