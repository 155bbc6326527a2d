using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using Excel = BelreVo.Utilities.Office.Excel;
using Outlook = BelreVo.Utilities.Office.Outlook;
using PowerPoint = BelreVo.Utilities.Office.PowerPoint;
using Word = BelreVo.Utilities.Office.Word;

namespace BelreVo.Utilities.Office.ReferenceManagerWrapper
{
    /// <summary>
    /// Defines the API necessary for interacting with the BelreVo Reference Manager (APWReferenceManager object).
    /// </summary>
    public sealed partial class ReferenceManager : IReferenceManagerWrapper
    {
        /// <summary>
        /// The instance is created during type initialization. If the ProgID is not registered,
        /// CreateObject throws, which surfaces as a TypeInitializationException on first use of the
        /// class.
        /// </summary>
        private static readonly ReferenceManager Instance = new ReferenceManager();

        private OfficeApplication _officeApplication;

        /// <summary>
        /// Gets the singleton instance of this reference manager.
        /// </summary>
        public IReferenceManagerWrapper Singleton => Instance;

        /// <summary>
        /// Gets the singleton instance of this reference manager.
        /// </summary>
        /// <returns>A <see cref="ReferenceManager"/> instance.</returns>
        public static ReferenceManager GetSingleton()
        {
            return Instance;
        }

        /// <summary>
        /// Gets the CoiDirector COI.
        /// </summary>
        public Interop.CoiDirector.ICoiDirectorInternal CoiDirector { get; private set; }

        #region Constructors

        /// <summary>
        /// Constructor. Initializes reference list.
        /// </summary>
        private ReferenceManager()
        {
            if (CoiDirector == null)
            {
                // The as-cast leaves CoiDirector null if the created COM object does not implement
                // ICoiDirectorInternal, and GetOfficeApplication then throws.
                CoiDirector = Microsoft.VisualBasic.Interaction.CreateObject("BelreVo.CoiDirector") as Interop.CoiDirector.ICoiDirectorInternal;
            }

            if(_officeApplication == null)
            {
                _officeApplication = GetOfficeApplication();
            }
        }

        /// <summary>
        /// Returns the appropriate OfficeApplication with a reference to the Office Application object model.
        /// </summary>
        /// <returns>The corresponding <see cref="OfficeApplication"/> object.</returns>
        private OfficeApplication GetOfficeApplication()
        {
            if(CoiDirector == null)
            {
                throw new NullReferenceException(
                    "CoiDirector has not been set for the Reference Manager; cannot " +
                    "get the current MS Office application.");
            }

            // The host is identified by testing the COM application object against each Office
            // interop type in turn.
            object currOfficeObject = ((Interop.CoiDirector.ICoiContext)CoiDirector.Context).Application;
            OfficeApplication officeApplication;
            if(currOfficeObject is Microsoft.Office.Interop.Excel.Application)
            {
                officeApplication = new Excel.ExcelApplication(
                    currOfficeObject as Microsoft.Office.Interop.Excel.Application);
            }
            else if(currOfficeObject is Microsoft.Office.Interop.Word.Application)
            {
                officeApplication = new Word.WordApplication(
                    currOfficeObject as Microsoft.Office.Interop.Word.Application);
            }
            else if(currOfficeObject is Microsoft.Office.Interop.PowerPoint.Application)
            {
                officeApplication = new PowerPoint.PowerPointApplication(
                    currOfficeObject as Microsoft.Office.Interop.PowerPoint.Application);
            }
            else if(currOfficeObject is Microsoft.Office.Interop.Outlook.Application)
            {
                officeApplication = new Outlook.OutlookApplication(
                    currOfficeObject as Microsoft.Office.Interop.Outlook.Application);
            }
            else
            {
                // Hosts of any other type give null. The PowerPoint and Word checks elsewhere then
                // fail, so those methods fall back to their empty results.
                officeApplication = null;
            }

            return officeApplication;
        }

        #endregion

        #region Reference Manager HTML Populator

        /// <summary>
        /// Returns the <see cref="Reference"/> View Model objects from the APW Ref Manager object.
        /// </summary>
        /// <returns>A <see cref="ReferenceList"/> objec.</returns>
        public ViewModels.ReferenceListViewModel GetReferenceListViewModel()
        {
            ViewModels.ReferenceListViewModel referenceList = new ViewModels.ReferenceListViewModel();

            // Getting the latest version of references from APW Ref Manager, without descriptions,
            // as of earlier implementation of the View for the new Reference Manager.
            referenceList.ReferenceList = GetLatestReferences(false, false);
            // An empty list is returned without subscribing anything, which happens either when
            // the store is empty or when it could not be read.
            if (referenceList.ReferenceList.Count == 0)
            {
                return referenceList;
            }

            // Add event hanlders to the ViewModel for synchronizing the Reference Manager HTML list in the 
            // future with the APWReferenceManager object
            foreach(ViewModels.ReferenceViewModel reference in referenceList.ReferenceList)
            {
                // Event handler for referencing the ReferenceList ViewModel object (for proper updating)
                // Needed for editing the reference (will update the ReferenceUpdateLog there) -----
                reference.EditedReference += referenceList.EditReference;
                // ---
                // Event handler for referencing the APWReferenceManager object for possible "future-save"
                // edits (necessary for the post-close synchronization of the Reference Manager) -----
                reference.EditedReference += EditReference;
                // ---

                // Have the ReferenceList and ReferenceManager both listen to the ReferenceViewModel object's
                // DeletedReference event
                reference.DeletedReference += referenceList.RemoveReference;
                // Both handlers are attached here because GetLatestReferences builds the view
                // models, and the list view model's constructor subscribes nothing when no
                // collection is passed.
                reference.DeletedReference += RemoveReference;
            }

            return referenceList;
        }
        #endregion Reference Manager HTML Populator

        #region API Method Definitions

        /// <summary>
        /// Will return the reference which has specified reference name.
        /// </summary>
        /// <param name="refName">The name of the reference.</param>
        /// <returns>Will return the reference name.</returns>
        public Models.ReferenceModel GetReference(string refName)
        {
            try
            {
                if(string.IsNullOrEmpty(refName))
                {
                    return null;
                }

                // Each getter swallows its own failures and returns empty, so the catch below is
                // reached only by failures outside them.
                string refValue = this.GetReferenceValue(refName);
                string refDescription = this.GetReferenceDescription(refName);

                // A null value from the store means the name is unknown, so no model is built. An
                // empty value still yields a model.
                return refValue == null ? null : new Models.ReferenceModel(refName, refValue, refDescription);
            }
            catch(Exception)
            {
                // Not logging an exception or comparing the APWReferenceManager exception to null
                // here because if the Reference Manager throws an error it will set the reference to 
                // null, which will be caught by the null check otherwise.
                // Implementing this to prevent this COI from failing up-level
                OfficeLogger.Error(
                    "Failed to get reference information.");
            }

            return null;
        }

        #region View Model Edit/Delete Handlers

        /// <summary>
        /// Handles the event for the modification of a reference via the new Reference Manager's HTML UI.
        /// The change is made to the APWReferenceManager object for future syncing.
        /// </summary>
        /// <param name="sender">The sender object.</param>
        /// <param name="args">An object that can be type-converted to an <see cref="EditEventArgs"/> object.</param>
        public void EditReference(object sender, EventArgs args)
        {
            if (!(args is ViewModels.EditEventArgs eventArgs) ||
                eventArgs.PreviousReference == null ||
                eventArgs.NewReference == null) { return; }

            // If name is the exact same as previous, then we can use the ModifyReference(...) method with an empty
            // new title
            if (eventArgs.PreviousReference.Name == eventArgs.NewReference.Name)
            {
                ModifyReference(eventArgs.PreviousReference.Name, eventArgs.NewReference.Value, "", eventArgs.NewReference.Description);
            }
            else
            {
                ModifyReference(eventArgs.PreviousReference.Name, eventArgs.NewReference.Value, eventArgs.NewReference.Name, eventArgs.NewReference.Description);
            }
        }

        /// <summary>
        /// Handles the event for the removal of a reference via the new Reference Manager's HTML UI.
        /// The change is made to the APWReferenceManager object for future syncing.
        /// </summary>
        /// <param name="sender">The sender object.</param>
        /// <param name="args">An object that can be type-converted to a <see cref="DeleteEventArgs"/> object.</param>
        public void RemoveReference(object sender, EventArgs args)
        {
            if (!(args is ViewModels.DeleteEventArgs eventArgs) ||
                eventArgs.DeletedReference == null) { return; }

            // Unsubscribes before deleting so that a later raise of these events on the removed
            // view model does not reach the store again.
            eventArgs.DeletedReference.DeletedReference -= RemoveReference;
            eventArgs.DeletedReference.EditedReference -= EditReference;
            DeleteReference(eventArgs.DeletedReference.Name);
        }
        #endregion View Model Edit/Delete Handlers
        #region APW RefManager API Methods

        /// <summary>
        /// Adds a new reference to the APWReferenceManager object and the cache for this instance of
        /// the <see cref="ReferenceManager"/> COI by calling AddReference(...) on the APWReferenceManager object.
        /// </summary>
        /// <param name="refName">Name of the reference.</param>
        /// <param name="refValue">Value of reference.</param>
        /// <param name="refDescription">Description of reference.</param>
        /// <returns>True if the reference was added successfully; false if the reference was
        /// already in the APWReferenceManager object.</returns>
        public bool AddReference(string refName, string refValue, string refDescription = "")
        {
            if (!TryGetApwReferenceManager(out Interop.apwReferenceManager.RefManagerClass referenceManager))
            {
                return false;
            }

            // Add references to the Ref Manager
            try
            {
                // GetReferenceValue returns empty on failure as well as on a missing name. An
                // empty result is taken to mean the name is free, and a null or empty refName is
                // never added.
                if (!string.IsNullOrEmpty(refName) && string.IsNullOrEmpty(this.GetReferenceValue(refName)))
                {
                    referenceManager.AddReference(
                        refName, refValue, string.IsNullOrEmpty(refDescription) ? string.Empty : refDescription);
                    return true;
                }
            }
            catch (Exception)
            {
                OfficeLogger.Error(
                    "Failed to add reference to APWReferenceManager.");
            }

            return false;
        }

        /// <summary>
        /// Modifies a new reference to the APWReferenceManager object and the cache for this instance of
        /// the <see cref="ReferenceManager"/> COI by calling ModifyReference(...) on the APWReferenceManager object.
        /// </summary>
        /// <param name="oldRefName">The name of the old reference.</param>
        /// <param name="value">The value of the new reference.</param>
        /// <param name="newRefName">The name of the new reference.</param>
        /// <param name="description">The description of the new reference.</param>
        /// <returns>True if the reference was modified successfully; false if the old reference was not found,
        /// or if the new reference already exists in the APWReferenceManager object.</returns>
        public bool ModifyReference(
            string oldRefName,
            string value,
            string newRefName = "",
            string description = "")
        {
            if (!TryGetApwReferenceManager(out Interop.apwReferenceManager.RefManagerClass referenceManager))
            {
                return false;
            }

            try
            {
                // Shifting reference updates to the Reference Manager
                if (string.IsNullOrEmpty(newRefName))
                {
                    referenceManager.ModifyReference(oldRefName, value, description);
                    return true;
                }

                // A rename is refused, returning false, when the new name already exists.
                // Otherwise it is done as a delete followed by an add, so the store never holds
                // both names at once.
                if(!string.IsNullOrEmpty(newRefName) && !IsReferenceName(newRefName))
                {
                    referenceManager.DeleteReference(oldRefName);
                    referenceManager.AddReference(newRefName, value, description);
                    return true;
                }
            }
            catch (Exception)
            {
                OfficeLogger.Error(
                    "Failed to update reference information in APWRefereceManager.");
            }

            return false;
        }

        /// <summary>
        /// Deletes the specified reference name from the APWReferenceManager object.
        /// </summary>
        /// <param name="refName">Name of the reference.</param>
        /// <returns>True if the reference name was deleted successfully; false if the reference was
        /// not found in the APWReferenceManager object.</returns>
        public bool DeleteReference(string refName)
        {
            if (!TryGetApwReferenceManager(out Interop.apwReferenceManager.RefManagerClass referenceManager))
            {
                return false;
            }

            try
            {
                referenceManager.DeleteReference(refName);
                return true;
            }
            catch (Exception)
            {
                OfficeLogger.Error(
                    "Failed to delete reference from APWReferenceManager.");
            }

            return false;
        }

        /// <summary>
        /// Will return the reference name of the specified reference value.
        /// </summary>
        /// <param name="value">The value of the reference.</param>
        /// <returns>The name of the reference.</returns>
        public string GetReferenceName(string value)
        {
            if (!TryGetApwReferenceManager(out Interop.apwReferenceManager.RefManagerClass referenceManager))
            {
                return string.Empty;
            }

            try
            {
                Array refArr = referenceManager.GetAllRefNamesAndValues();
                // Values sit at the odd indices of the flat name/value array, and each name is at
                // the index just before its value. The first matching value wins.
                for(int i = 1; i < refArr.Length; i += 2)
                {
                    if(refArr.GetValue(i).ToString() == value)
                    {
                        return refArr.GetValue(i - 1).ToString();
                    }
                }

                return string.Empty;
            }
            catch (Exception)
            {
                OfficeLogger.Error(
                    "Failed to get reference name from APWReferenceManager.");
            }

            return string.Empty;
        }

        /// <summary>
        /// Gets the value of the specified reference name.
        /// </summary>
        /// <param name="refName">Name of the reference.</param>
        /// <returns>The value of the reference with the specified reference name.</returns>
        public string GetReferenceValue(string refName)
        {
            if (!TryGetApwReferenceManager(out Interop.apwReferenceManager.RefManagerClass referenceManager))
            {
                return string.Empty;
            }

            try
            {
                return referenceManager.GetRefValue(refName);
            }
            catch (Exception)
            {
                OfficeLogger.Error(
                    "Failed to get reference value from APWReferenceManager.");
            }

            return string.Empty;
        }

        /// <summary>
        /// Gets the description of the specified reference.
        /// </summary>
        /// <param name="refName">Name of the reference.</param>
        /// <returns>The description of the specified reference name.</returns>
        public string GetReferenceDescription(string refName)
        {
            if (!TryGetApwReferenceManager(out Interop.apwReferenceManager.RefManagerClass referenceManager))
            {
                return string.Empty;
            }

            try
            {
                return referenceManager.GetRefDescription(refName);
            }
            catch (Exception)
            {
                OfficeLogger.Error(
                    "Failed to get reference description from APWReferenceManager.");
            }

            return string.Empty;
        }

        /// <summary>
        /// Gets all of the reference names from the APWRefrenceManager object.
        /// </summary>
        /// <returns>List of all reference names; empty if APWRefrenceManager object
        /// cannot be initialized or if action failed.</returns>
        public List<string> GetAllReferenceNames()
        {
            List<string> allRefNames = new List<string>();
            if (!TryGetApwReferenceManager(out Interop.apwReferenceManager.RefManagerClass referenceManager))
            {
                return allRefNames;
            }

            try
            {
                Array refs = referenceManager.GetAllRefNamesAndValues();
                // Names sit at the even indices of the flat name/value array.
                for (int i = 0; i < refs.Length; i = i + 2)
                {
                    allRefNames.Add(refs.GetValue(i).ToString());
                }

                return allRefNames;
            }
            catch (Exception)
            {
                OfficeLogger.Error(
                    "Failed to retrieve all reference names from APWReferenceManager.");
            }

            return allRefNames;
        }

        /// <summary>
        /// Determines whether or not the specified reference name exists in the APWReferenceManager object.
        /// </summary>
        /// <param name="refName">Name of the reference.</param>
        /// <returns>True if reference name exists; false otherwise (or if unable to get from APWRefMgr object).</returns>
        public bool IsReferenceName(string refName)
        {
            if (!TryGetApwReferenceManager(out Interop.apwReferenceManager.RefManagerClass referenceManager))
            {
                return false;
            }

            try
            {
                var refs = referenceManager.GetAllRefNamesAndValues();
                foreach (object element in refs)
                {
                    // Every element is compared, and the match ignores case. A rename that differs
                    // only in case from an existing entry is therefore reported as existing.
                    if (string.Compare((string)element, refName, StringComparison.OrdinalIgnoreCase) == 0)
                    {
                        return true;
                    }
                }

                return false;
            }
            catch (Exception)
            {
                OfficeLogger.Error(
                    "Failed to get references from APWReferenceManager in 'IsReferenceName' method.");
            }

            return false;
        }

        /// <summary>
        /// Determines whether or not the specified reference value exists in the APWReferenceManager object.
        /// </summary>
        /// <param name="refValue">Value of the reference.</param>
        /// <returns>True if reference value exists; false otherwise (or if unable to get from APWRefMgr object).</returns>
        public bool IsReferenceValue(string refValue)
        {
            if (!TryGetApwReferenceManager(out Interop.apwReferenceManager.RefManagerClass referenceManager))
            {
                return false;
            }

            try
            {
                var refs = referenceManager.GetAllRefNamesAndValues();
                foreach (object value in refs)
                {
                    // The comparison is ordinal and case-sensitive. A null refValue matches only a
                    // null element.
                    if ((string)value == refValue)
                    {
                        return true;
                    }
                }

                return false;
            }
            catch (Exception)
            {
                OfficeLogger.Error(
                    "Failed to get references from APWReferenceManager in 'IsReferenceValue' method.");
            }

            return false;
        }

        /// <summary>
        /// Gets the references currently saved in the APWReferenceManager object.
        /// </summary>
        /// <param name="shouldIncludeDescriptions">Boolean value indicating whether or not the latest references
        /// should contain non-empty descriptions in the returned reference models; defaults to false.</param>
        /// <param name="shouldGetResolvedValues">Boolean value associated with wanting to receive (or not receive) reference
        /// with their user-friendly resolved values in an HTML table; defaults to false.</param>
        /// <returns>All the references in the appropriate format for use in the new Reference Manager's HTML UI.</returns>
        public ObservableCollection<ViewModels.ReferenceViewModel> GetLatestReferences(
            bool shouldIncludeDescriptions = false,
            bool shouldGetResolvedValues = false)
        {
            if (!TryGetApwReferenceManager(out Interop.apwReferenceManager.RefManagerClass referenceManager))
            {
                return new ObservableCollection<ViewModels.ReferenceViewModel>();
            }

            try
            {
                Array allRefs = shouldGetResolvedValues ?
                    referenceManager.GetAllRefNamesAndResolvedValues() :
                    referenceManager.GetAllRefNamesAndValues();
                if (allRefs == null || allRefs.Length == 0)
                {
                    return new ObservableCollection<ViewModels.ReferenceViewModel>();
                }

                var referenceVms = new List<ViewModels.ReferenceViewModel>();
                // The array is read as flat name/value pairs: [name0, value0, name1, value1, ...].
                for (int i = 0; i < allRefs.Length; i++)
                {
                    string referenceName = (string)allRefs.GetValue(i);
                    // Each pass consumes two elements, a name followed by its value, because i is
                    // also incremented here. An odd-length array makes the last GetValue throw,
                    // and the catch then returns an empty collection.
                    string referenceValue = (string)allRefs.GetValue(++i);
                    string description = String.Empty;
                    if (shouldIncludeDescriptions)
                    {
                        description = referenceManager.GetRefDescription(referenceName);
                    }

                    var vm = new ViewModels.ReferenceViewModel(this, new Models.ReferenceModel(referenceName, referenceValue, description));
                    referenceVms.Add(vm);
                }

                return new ObservableCollection<ViewModels.ReferenceViewModel>(referenceVms);
            }
            catch (Exception)
            {
                OfficeLogger.Error(
                    "Failed to get references from APWReferenceManager in 'GetLatestReferences' method.");
            }

            return new ObservableCollection<ViewModels.ReferenceViewModel>();
        }

        /// <summary>
        /// Walks through the Reference Manager's latest references and their descriptions.
        /// </summary>
        public void PrintApwReferences()
        {
            if (!TryGetApwReferenceManager(out Interop.apwReferenceManager.RefManagerClass apwRefManager))
            {
                return;
            }

            try
            {
                Array allRefs = apwRefManager.GetAllRefNamesAndValues();
                // Throws on a null array, and the catch below logs that as a failure. The loop
                // reads name/value pairs the same way GetLatestReferences does.
                if (allRefs.Length == 0) { return; }

                for (int i = 0; i < allRefs.Length; i++)
                {
                    string referenceName = (string)allRefs.GetValue(i);
                    string _ = (string)allRefs.GetValue(++i);
                    var description = this.GetReferenceDescription(referenceName);
                }
            }
            catch (Exception)
            {
                OfficeLogger.Error(
                    "Failed to retrieve latest references from APWReferenceManager.");
            }
        }
        #endregion APW RefManager API Methods

        #region Reference Update-Related Methods

        /// <summary>
        /// Returns the active objecst of the current document that have the <see cref="ActiveGraph"/> or <see cref="ActiveField"/>
        /// attached to them AND contain a reference to the <see cref="Reference"/> whose name is passed into this method.
        /// </summary>
        /// <param name="referenceName">The name of the reference.</param>
        /// <returns>A list of possibly empty active objects.</returns>
        public List<IActiveObjectSelection> GetActiveObjectsContainingReference(string referenceName)
        {
            // Non-PowerPoint hosts return null rather than an empty list. Callers must null-check
            // the result, as UpdateActiveObjectsWithReferences does.
            if(!(_officeApplication is PowerPoint.PowerPointApplication))
            {
                // Have to return null here as it still could be possible to have matches even if the object
                // selections are empty, mainly for the case when there are Sub-Report numbers
                // spanning multiple slides (since the Reference Manager's references are global to the
                // current document)
                return null;
            }

            // Get references that could be substrings of the name that we are searching for, and trim them
            // such that any reference we are looking for that is in the given reference as a substring
            // is still covered in the resulting references list.
            GetReferencesWithReferenceNameAsSubstring(out var refsWithRefNameAsASubstring, referenceName);


            // Gathers every active object in the presentation. The per-object checks below decide
            // which ones are kept.
            List<IActiveObjectSelection> allActiveObjectSelections =
                BelreVo.Utilities.Office.PowerPoint.PowerPointActiveObjectSelectionFactory.GetAllActiveObjects(
                    CoiDirector, _officeApplication as BelreVo.Utilities.Office.PowerPoint.PowerPointApplication);

            var allObjectsContainingReference = new List<IActiveObjectSelection>();

            foreach(IActiveObjectSelection singleObjectSelection in allActiveObjectSelections)
            {
                switch (singleObjectSelection.Type)
                {
                    case ActiveObjectSelectionType.PptActiveField:
                        if (singleObjectSelection is
                            BelreVo.Utilities.Office.PowerPoint.ActiveFieldSelection singleFieldSelection &&
                            IsReferenceNameInString(refsWithRefNameAsASubstring, referenceName, singleFieldSelection.Formula))
                        {
                            allObjectsContainingReference.Add(singleFieldSelection);
                        }
                        break;
                    case ActiveObjectSelectionType.PptActiveGraph:
                        // Check the graph in explicit mode and not at a high-level,
                        // because we can actually have multiple references in graphs,
                        // so do not want to only catch edits for graphs with $ProtigerChartVersion
                        // in the resulting XML string. However, this does require us to have higher 
                        // performance-costs in accessing the chart string
                        var graphString = GetChartString(singleObjectSelection);
                        if (!string.IsNullOrEmpty(graphString) &&
                            IsReferenceNameInString(refsWithRefNameAsASubstring, referenceName, graphString))
                        {
                            allObjectsContainingReference.Add(singleObjectSelection);
                        }
                        break;
                    default:
                        break;
                }
            }

            return allObjectsContainingReference;
        }

        /// <summary>
        /// Determines whether or not a reference with the same name as the reference name of the passed in reference model
        /// exists elsewhere in the document; meant to exclude instances where a reference that exists in the Reference
        /// Manager with no title (word = '{value}') shows up in the list twice for all instances of that value.
        /// </summary>
        /// <param name="referenceName">The name of the reference.</param>
        /// <returns><see langword="false"/> unless the reference exists elsewhere in the document, in which case the
        /// query will return <see langword="true"/>.</returns>
        public bool DoesReferenceExistElsewhere(string referenceName)
        {
            // Used for the Reference Manager Widget's HTML table edit box interaction -----
            if(!(_officeApplication is PowerPoint.PowerPointApplication))
            {
                // Outside PowerPoint no objects are searched, and the method always answers false.
                return false;
            }

            // Uses the same longer-name exclusion as GetActiveObjectsContainingReference, so a
            // name embedded in a longer reference does not count as a match.
            GetReferencesWithReferenceNameAsSubstring(out var refsWithRefNameAsASubstring, referenceName);

            List<IActiveObjectSelection> allActiveObjectSelections =
                BelreVo.Utilities.Office.PowerPoint.PowerPointActiveObjectSelectionFactory.GetAllActiveObjects(
                    CoiDirector, _officeApplication as BelreVo.Utilities.Office.PowerPoint.PowerPointApplication);

            foreach (IActiveObjectSelection singleObjectSelection in allActiveObjectSelections)
            {
                switch (singleObjectSelection.Type)
                {
                    case ActiveObjectSelectionType.PptActiveField:
                        if (singleObjectSelection is
                            BelreVo.Utilities.Office.PowerPoint.ActiveFieldSelection singleFieldSelection &&
                            IsReferenceNameInString(
                                refsWithRefNameAsASubstring, referenceName, singleFieldSelection.Formula))
                        {
                            // Return true as early as we can upon match
                            return true;
                        }
                        break;
                    case ActiveObjectSelectionType.PptActiveGraph:
                        // Check the graph in explicit mode and not at a high-level,
                        // because we can actually have multiple references in graphs,
                        // so do not want to only catch edits for graphs with $ProtigerChartVersion
                        // in the resulting XML string. However, this does require us to have higher 
                        // performance-costs in accessing the chart string
                        var graphString = GetChartString(singleObjectSelection);
                        if (!string.IsNullOrEmpty(graphString) &&
                            IsReferenceNameInString(
                                refsWithRefNameAsASubstring, referenceName, graphString))
                        {
                            // Return true as early as we can upon match
                            return true;
                        }
                        break;
                    default:
                        break;
                }
            }

            return false;
        }

        /// <summary>
        /// Returns the XML string in the ActiveGraph's FDSChart object.
        /// </summary>
        /// <param name="activeObject">An <see cref="IActiveObjectSelection"/> object.</param>
        /// <returns>The XML string, or null.</returns>
        private string GetChartString(IActiveObjectSelection activeObject)
        {
            if (!(activeObject is BelreVo.Utilities.Office.PowerPoint.ActiveGraphSelection activeGraph))
            {
                return null;
            }

            // Get the chart string from the Data Persister
            var fdsChart = activeGraph.AGShape.OLEFormat.Object as Interop.FDSChart.FDSChart;
            if (fdsChart == null)
            {
                return null;
            }

            var pChart = fdsChart as Interop.FDSChart._DFDSChart;
            // The XML is fetched through the chart's generic ObjectAction entry point with the
            // "GetXMLString" action.
            return (string)pChart.ObjectAction("", default(Interop.FDSChart.ActionFlags), "GetXMLString", "");
        }

        /// <summary>
        /// This helper method examines the reference name given as referenceName, and returns a references
        /// that can be its substrings, prior to trimming them, as well.
        /// </summary>
        /// <param name="refsWithRefNameAsASubstring">The list of references with the reference name as a substring.</param>
        /// <param name="referenceName">The reference name used for identifying the references in the list.</param>
        private void GetReferencesWithReferenceNameAsSubstring(out List<string> refsWithRefNameAsASubstring, string referenceName)
        {
            refsWithRefNameAsASubstring = GetAllReferenceNames();
            // Sorts names longest first, with nulls last; for example "RevQ1Adj", "RevQ1", "Rev",
            // "X". The cut below depends on this order.
            refsWithRefNameAsASubstring.Sort((string lhs, string rhs) => lhs != null || rhs != null ?
                lhs != null ? rhs != null ? lhs.Length <= rhs.Length ? rhs.Length <= lhs.Length ? 0 : 1 : -1 : -1 : 1 : 0);
            int referenceNameStartingIndex = -1;
            for(int i = 0; i < refsWithRefNameAsASubstring.Count; i++)
            {
                if(refsWithRefNameAsASubstring[i].Length <= referenceName.Length)
                {
                    referenceNameStartingIndex = i;
                    break;
                }
            }

            // Keeps only the names strictly longer than referenceName, the ones that sit before
            // the first name no longer than it. When that first name is at index 0, or no such
            // name exists, the list becomes empty. With "Rev" and the list above, the start index
            // is 2, so the range is "RevQ1Adj" and "RevQ1".
            refsWithRefNameAsASubstring = referenceNameStartingIndex > 0 ?
                refsWithRefNameAsASubstring.GetRange(0, referenceNameStartingIndex) : new List<string>();
            // Drops every longer name that does not contain referenceName. i is decremented after
            // each RemoveAt so the element shifted into slot i is still checked.
            for(int i = 0; i < refsWithRefNameAsASubstring.Count; i++)
            {
                if(refsWithRefNameAsASubstring[i].IndexOf(referenceName) < 0)
                {
                    refsWithRefNameAsASubstring.RemoveAt(i--);
                }
            }
        }

        /// <summary>
        /// Determines whether or not the given string contains the reference name.
        /// </summary>
        /// <param name="refsWithRefNameAsASubstring">A list of references with whom the reference shares a substring or subset.</param>
        /// <param name="referenceName">The name of the reference in the Reference Manager that is sought after.</param>
        /// <param name="stringToCheck">The string that we expect to contain the reference name.</param>
        /// <returns>True if the string contains the reference name; false otherwise.</returns>
        private static bool IsReferenceNameInString(IEnumerable<string> refsWithRefNameAsASubstring, string referenceName, string stringToCheck)
        {
            // A quick plain-substring test that rejects most strings before any index scanning is
            // done.
            if (!stringToCheck.Contains(referenceName))
            {
                return false;
            }

            // To prevent leaving out objects from ActiveObjectSelections that contain variables
            // that share a subtring with what the current object selection is searching for, 
            // we create a list and keep note of the indexes for these
            // substrings to prevent false negative matches.
            List<int> referenceIndexes = new List<int>();
            // Reference names appear in formulas and chart XML prefixed with "$", so only prefixed
            // hits are counted.
            var refNameToSearch = "$" + referenceName;

            if (stringToCheck.Contains(refNameToSearch))
            {
                foreach (var memberRef in refsWithRefNameAsASubstring)
                {
                    var refSubstring = "$" + memberRef;
                    if (stringToCheck.Contains(refSubstring))
                    {
                        referenceIndexes.AddRange(IndexOfAll(stringToCheck, refSubstring));
                    }
                }

                // The string matches only if some "$"+referenceName hit starts at an index not
                // shared by a longer name. In "$RevQ1 + $Rev", "$Rev" is found at 0 and 9 and
                // "$RevQ1" at 0, so index 9 makes it true. "$RevQ1" alone gives false.
                return IndexOfAll(stringToCheck, refNameToSearch).Any(
                    referenceNameIndex => !referenceIndexes.Contains(referenceNameIndex));
            }

            return false;
        }

        /// <summary>
        /// Returns all indexes where the matching string is in the source string.
        /// </summary>
        /// <param name="sourceString">The source string to check.</param>
        /// <param name="matchString">The string to match for within the source string.</param>
        /// <returns>An enumerable of indexes of all the locations of the matching string in the source string.</returns>
        public static IEnumerable<int> IndexOfAll(string sourceString, string matchString)
        {
            // Escaping makes "$" and any other metacharacters in the name match literally.
            // Regex.Matches returns non-overlapping hits from left to right.
            matchString = System.Text.RegularExpressions.Regex.Escape(matchString);
            return from System.Text.RegularExpressions.Match match in System.Text.RegularExpressions.Regex.Matches(sourceString, matchString)
                   select match.Index;
        }

        /// <summary>
        /// This helper method will update all relevant objects within the document that use references
        /// </summary>
        /// <param name="referenceUpdateInformation"></param>
        public void UpdateActiveObjectsWithReferences(ReferenceUpdateInformation referenceUpdateInformation)
        {
            if (_officeApplication is PowerPoint.PowerPointApplication)
            {
                var activeObjectsContainingUpdatedReferences = new List<IActiveObjectSelection>();
                foreach (ReferenceUpdate referenceEdit in referenceUpdateInformation.Updates)
                {
                    // Only in-place modifications drive a targeted refresh. Creates, deletes,
                    // selects and renames are ignored, and objects are looked up by the old name.
                    if (referenceEdit.ReferenceAction == ReferenceUpdate.UpdateTypes.Modify &&
                        !referenceEdit.IsNameChange)
                    {
                        var activeObjectsForRef = GetActiveObjectsContainingReference(
                            (referenceEdit.OldReference ?? referenceEdit.Reference).Name);
                        if (activeObjectsForRef != null)
                        {
                            activeObjectsContainingUpdatedReferences.AddRange(activeObjectsForRef);
                        }
                    }
                }

                // Objects are not de-duplicated, so an object that uses several edited references
                // is refreshed once per reference.
                foreach (var objectSelection in activeObjectsContainingUpdatedReferences)
                {
                    PowerPoint.ActiveObjectRefresher.RefreshActiveObject(objectSelection, CoiDirector);
                }
            }
            else if (_officeApplication is Word.WordApplication)
            {
                // Word has no per-reference lookup here, so every active object is refreshed once
                // whatever the updates contain.
                Word.ActiveObjectRefresher.RefreshAllActiveObjects(CoiDirector);
            }
        }
        #endregion Reference Update-Related Methods

        #endregion API Method Definitions
    }

    /// <summary>
    /// This class represents a list of updates corresponding to how references have been changed
    /// in the Reference Manager widget thus far.
    /// </summary>
    public class ReferenceUpdateInformation
    {
        /// <summary>
        /// Default constructor that sets the <see cref="Updates"/> property to an empty List.
        /// </summary>
        public ReferenceUpdateInformation()
        {
            Updates = new List<ReferenceUpdate>();
        }

        /// <summary>
        /// Gets or sets the List of <see cref="ReferenceUpdate"/> objects.
        /// </summary>
        public List<ReferenceUpdate> Updates { get; set; }
    }

    /// <summary>
    /// This class represents an update to a reference, in the form of <see cref="UpdateTypes"/>,
    /// so that updates can be tracked in the Reference Manager widget and used if any additional
    /// necessary updates must be made.
    /// </summary>
    public class ReferenceUpdate
    {
        /// <summary>
        /// The types of actions that are available for reference updates.
        /// </summary>
        public enum UpdateTypes
        {
            /// <summary>
            /// Represents a new reference being entered into the Reference Manager.
            /// </summary>
            Create = 0,
            /// <summary>
            /// Represents a new reference that is being modified from its old name to
            /// something new.
            /// </summary>
            Modify,
            /// <summary>
            /// Represents the removal of a reference.
            /// </summary>
            Delete,
            /// <summary>
            /// Represents that a reference has been selected.
            /// </summary>
            Select,
            /// <summary>
            /// The value a reference refers to changed (the insert pane's name; this widget reports
            /// such changes as a Modify).
            /// </summary>
            RefersToChanged,
            /// <summary>
            /// The insert pane's name of a Modify.
            /// </summary>
            Renamed = Modify
        }

        /// <summary>
        /// Default constructor initiailzing the fields in this class.
        /// </summary>
        /// <param name="action">The <see cref="UpdateTypes"/> being performed.</param>
        /// <param name="updatedRef">The <see cref="Models.ReferenceModel"/> with the updated reference information.</param>
        /// <param name="oldRef">The <see cref="Models.ReferenceModel"/> with the reference information prior to
        /// updates being made.</param>
        public ReferenceUpdate(UpdateTypes action, Models.ReferenceModel updatedRef, Models.ReferenceModel oldRef = null)
        {
            ReferenceAction = action;
            // The models are copied so that later edits to the view models do not alter entries
            // already logged. A null updatedRef throws here.
            Reference = new Models.ReferenceModel(updatedRef.Name, updatedRef.Value, updatedRef.Description);
            // OldReference stays null for a Create or Delete logged without a previous reference.
            OldReference = oldRef == null ? null : new Models.ReferenceModel(oldRef.Name, oldRef.Value, oldRef.Description);
        }

        /// <summary>
        /// Overriden ToString() method for this class.
        /// </summary>
        /// <returns>Common delimiter-seperated text-form description of this class.</returns>
        public override string ToString()
        {
            // A Modify without an OldReference falls through to the single-reference format.
            if (ReferenceAction == UpdateTypes.Modify &&
                OldReference != null)
            {
                return string.Format("---------------BEGIN REFERENCE INFO---------------\nAction: {0} \n"
                                   + "Reference name: \n\tCurrent: {1} | Previous: {4} \n" +
                                   "Reference value: \n\tCurrent: {2} | Previous: {5} \nReference description: " +
                                   "\n\tCurrent: {3} | Previous: {6} \n" +
                                   "---------------END REFERENCE INFO-----------------\n",
                                   ReferenceAction, Reference.Name, Reference.Value, Reference.Description,
                                   OldReference.Name, OldReference.Value, OldReference.Description);
            }

            return string.Format("---------------BEGIN REFERENCE INFO---------------\nAction: {0} \nReference name: {1} " +
                               "\nReference value: {2} \nReference description: {3} \n" +
                               "---------------END REFERENCE INFO-----------------\n",
                               ReferenceAction, Reference.Name, Reference.Value, Reference.Description);
        }

        /// <summary>
        /// Gets or sets the <see cref="UpdateTypes"/> being performed for this reference.
        /// </summary>
        public UpdateTypes ReferenceAction;

        /// <summary>
        /// Gets or sets the <see cref="Models.ReferenceModel"/> describing the reference.
        /// </summary>
        public Models.ReferenceModel Reference;

        /// <summary>
        /// Gets or sets the <see cref="Models.ReferenceModel"/> describing the reference before edits were made to it.
        /// </summary>
        public Models.ReferenceModel OldReference;

        /// <summary>
        /// Helper function for determining if this is a name change for a reference modification.
        /// </summary>
        /// <returns>True if the name has changed; false otherwise.</returns>
        public bool IsNameChange
        {
            get
            {
                if(ReferenceAction != UpdateTypes.Modify)
                {
                    return false;
                }

                if(Reference == null ||
                    OldReference == null)
                {
                    return false;
                }

                // The names are compared ordinally, so a change in case alone counts as a rename.
                return Reference.Name != OldReference.Name;
            }
        }
    }
}
