using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Input;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Detail.Properties;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    using BelreVo.TaskPane.FuelService.Models;
    using BelreVo.Utilities.Office;

    /// <summary> View model for References </summary>
    public partial class ReferencesUsedViewModel : ViewModelBase
    {
        #region Constructor

        /// <summary>
        /// public constructor that accepts the reference property list and converts to corresponding reference view model.
        /// </summary>
        /// <param name="references"> list of reference objects </param>
        public ReferencesUsedViewModel(List<DetailReference> references)
        {
            // Null input leaves ReferenceList null and IsActiveGraph false.
            if(references == null) return;

            // create a list of view models from the list of models -- should never return null as long as !null
            List<DetailReferenceViewModel> modelList = references.Select(reference => new DetailReferenceViewModel(reference)).ToList();

            ReferenceList = modelList;
            IsActiveGraph = false;
        }

        #endregion 

        #region Public Interface

        /// <summary>Property to track the list of references used</summary>
        public List<DetailReferenceViewModel> ReferenceList
        {
            get { return _referenceList; }
            set
            {
                _referenceList = value;
                OnPropertyChanged("ReferenceList");
            }
        }

        #endregion

        #region Chart/Reference Methods

        /// <summary>
        /// INST5361708 - Overloaded constructor for the Charts references used. Charts have an extra attribute
        /// which should determine wether it is the active chart(it appears in Edit Selection) or not. The active chart
        /// also has an edit option which hosts the LaunchCommand bound to a button handler.
        /// </summary>
        /// <param name="chartReferences">The references to create view models for.</param>
        /// <param name="launchEdit">The action to preform when clicking the Edit button for
        /// the Active Chart.</param>
        public ReferencesUsedViewModel(List<DetailReference> chartReferences, Action launchEdit)
            : this(chartReferences)
        {
            // Runs after the base constructor, so the chart flag overrides the false set there,
            // even when the list is null.
            _launchActiveGraphAction = launchEdit;
            IsActiveGraph = true;
        }

        #endregion

        #region Properties for Graphs
        /// <summary>
        /// Gets or sets the flag to determine whether the ReferencesUsed should behave 
        /// like or not the "Active Graph References" expander in Detail Pane
        /// where it needs an edit option to launch the change graph dialog.
        /// </summary>
        public bool IsActiveGraph
        {
            get { return _isActiveGraph; }
            set
            {
                _isActiveGraph = value;
                OnPropertyChanged("IsActiveGraph");
            }
        }
        #endregion

        #region ICommands

        /// <summary> Gets the LaunchCommand that will happen when the edit button is pressed for Charts. </summary>
        public ICommand LaunchCommand
        {
            get
            {
                return _launchCommand ?? (_launchCommand = new RelayCommand(o =>
                {
                    // Throws when the object was built by the list-only constructor, because no
                    // action is set in that case.
                    _launchActiveGraphAction.Invoke();
                }));
            }
        }

        /// <summary>
        /// Binds to the ReferenceCallback event of the webbrowser.  
        /// Called when the user clicks on a link within the report.
        /// </summary>
        public ICommand ReferenceCallbackCommand
        {
            get
            {
                return _referenceCallbackCommand ?? (_referenceCallbackCommand = new RelayCommand(o =>
                {
                    // Anything other than the expected update type is passed on as null.
                    HandleReferenceEvent(o as Utilities.Office.ReferenceManagerWrapper.ReferenceUpdateInformation);
                }));
            }
        }
        /// <summary>
        /// Applies the reference manager's changes to the listed references: a modified reference
        /// shows its new name and value, a deleted one leaves the list.
        /// </summary>
        private void HandleReferenceEvent(Utilities.Office.ReferenceManagerWrapper.ReferenceUpdateInformation referenceUpdateInfo)
        {
            if (referenceUpdateInfo == null || ReferenceList == null)
            {
                return;
            }

            var references = ReferenceList.Select(reference => new DetailReference { Name = reference.Name, Value = reference.Value }).ToList();
            foreach (var update in referenceUpdateInfo.Updates)
            {
                string name = (update.OldReference ?? update.Reference).Name;
                foreach (var reference in references.Where(reference => string.Equals(reference.Name, name, StringComparison.OrdinalIgnoreCase)).ToList())
                {
                    if (update.ReferenceAction == Utilities.Office.ReferenceManagerWrapper.ReferenceUpdate.UpdateTypes.Modify)
                    {
                        reference.Name = update.Reference.Name;
                        reference.Value = update.Reference.Value;
                    }
                    else if (update.ReferenceAction == Utilities.Office.ReferenceManagerWrapper.ReferenceUpdate.UpdateTypes.Delete)
                    {
                        references.Remove(reference);
                    }
                }
            }

            ReferenceList = references.Select(reference => new DetailReferenceViewModel(reference)).ToList();
        }
        #endregion

        #region Backing Fields

        /// <summary>Backing field for the ReferenceList property</summary>
        private List<DetailReferenceViewModel> _referenceList;

        /// <summary> Backing field for the ReferenceCallbackCommand command. </summary>
        private ICommand _referenceCallbackCommand;

        /// <summary>
        /// INST5361708 - Backing boolean field for the IsActiveGraph property.
        /// </summary>
        private bool _isActiveGraph;

        /// <summary>
        /// INST5361708 - Backing field to store the execution command for launching edit graph.
        /// </summary>
        private readonly Action _launchActiveGraphAction;

        /// <summary>
        /// Backing member variable for the LaunchCommand
        /// </summary>
        private ICommand _launchCommand;
        #endregion
    }
}
