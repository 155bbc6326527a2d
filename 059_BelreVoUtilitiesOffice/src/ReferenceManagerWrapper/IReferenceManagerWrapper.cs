/*
 * Declares the reference operations: looking up a reference's value, description or name from
 * either side, listing all names, and adding, modifying and deleting references by name. It also
 * builds view models for the list and finds the active objects that use a reference. Add, modify
 * and delete report success as a bool.
 */
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Office.ReferenceManagerWrapper.Models;
using BelreVo.Utilities.Office.ReferenceManagerWrapper.ViewModels;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace BelreVo.Utilities.Office.ReferenceManagerWrapper
{
    public interface IReferenceManagerWrapper
    {
        ICoiDirectorInternal CoiDirector { get; }
        IReferenceManagerWrapper Singleton { get; }
        ReferenceListViewModel GetReferenceListViewModel();
        ReferenceModel GetReference(string refName);
        /// <summary>
        /// EditReference and RemoveReference have event-handler signatures, so they can be attached
        /// directly to events.
        /// </summary>
        void EditReference(object sender, System.EventArgs args);
        void RemoveReference(object sender, System.EventArgs args);
        bool AddReference(string refName, string refValue, string refDescription = "");
        /// <summary>
        /// newRefName and description default to empty strings rather than null.
        /// </summary>
        bool ModifyReference(string oldRefName, string value, string newRefName = "", string description = "");
        bool DeleteReference(string refName);
        string GetReferenceName(string value);
        string GetReferenceValue(string refName);
        string GetReferenceDescription(string refName);
        List<string> GetAllReferenceNames();
        bool IsReferenceName(string refName);
        bool IsReferenceValue(string refValue);
        /// <summary>
        /// Both flags default to false when omitted.
        /// </summary>
        ObservableCollection<ReferenceViewModel> GetLatestReferences(bool shouldIncludeDescriptions = false, bool shouldGetResolvedValues = false);
        void PrintApwReferences();
        List<IActiveObjectSelection> GetActiveObjectsContainingReference(string referenceName);
        bool DoesReferenceExistElsewhere(string referenceName);
        void UpdateActiveObjectsWithReferences(ReferenceUpdateInformation referenceUpdateInformation);
    }
}
