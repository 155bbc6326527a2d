/*
 * Declares the COM-visible dual interface through which a host drives the linked-items form. The
 * host initializes it with a handler object and a window handle, then fills the source dropdowns
 * and list rows. It also reads the selection and source choices, and controls buttons, layout and
 * visibility.
 */
using System;
using System.Runtime.InteropServices;

namespace BelreVo.BelroRen.LinkedItemWizardForm
{
    
    #region IXLinkedItemsForm Interface
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [Guid("D2552105-32FF-4c20-9878-81D5EC265F68")]

    // User and setup doc functions
    public interface IXLinkedItemsForm
    {
        // Initialize the XLink items form
        [ DispId(1) ] void InitLinkedItemsForm(IXLinkItemsEventHandlers vbHandlers, int excelHandle);
        [ DispId(2) ] void Hide();

        #region Items Methods
        // Get the selected item keys
        [DispId(3)]
        string[] GetSelectedItemKeys();

    #endregion

    #region Source Methods
    /// <summary>
    /// Because docDefns is passed by ref, COM interop marshals the array in both directions.
    /// </summary>
    [DispId(4)]
    void SetUpSourceFilesDropdown(string prevSource, ref string[] docDefns, Boolean rememberSourceFiles);
        [DispId(5)]
        void SetUpShowLinksFromDropdown(string testString, int testStringLen, ref string[] showLinksInItems);
    #endregion  
	 
	    #region Caption Methods
    [DispId(6)]
    void InitStartTimeCaption(string timeStr);
    #endregion

    #region Selection Sheet Methods
    [DispId(7)]
    Int32 SourceFileIndex();
    #endregion

    #region ListItem Methods
    /// <summary>
    /// Each call supplies one row, identified by itemNumber, with its column texts in subItems.
    /// </summary>
    [DispId(8)]
    void AddListItem(int itemNumber, ref string[] subItems);
        #endregion

        #region Source Selector Methods
        [DispId(9)]
        String GetSourceType();
        [DispId(10)]
        String GetSourceName();
        #endregion

        #region Button Methods
        [DispId(12)]
        void SelectAllItems(Boolean selectItem);
        [DispId(14)]
        void SortListItems();
        [DispId(15)]
        void AutosizeColumns();
        [DispId(16)]
        void SetEditDocDefnState();
        [DispId(17)]
        void CloseForm();
        [DispId(18)]
        void ClearLinkedItemList();
        #endregion
        /// <summary>
        /// The arguments come in top, left, height, width order, matching
        /// IXLinkItemsEventHandlers.SaveFormState.
        /// </summary>
        [DispId(19)]
        void RestoreFormState(int top, int left, int height, int width);


        #region Form Events
        /// <summary>
        /// Late-bound callers read and write this as a property get and put under DispId 20.
        /// </summary>
        [DispId(20)]
        bool Visible { get; set; }

        #endregion
    }


    // IXLinkedItemsForm
    #endregion
}
