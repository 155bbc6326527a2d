/*
 * Declares the callback contract that the linked-items form uses to reach its host, as a
 * COM-visible dual interface. A derived interface adds selection queries and export commands. An
 * implementation is handed to the form through IXLinkedItemsForm.InitLinkedItemsForm.
 */
using System;
using System.Runtime.InteropServices;

namespace BelreVo.BelroRen.LinkedItemWizardForm
{
    #region IXLinkItemsEventHandlers Interface
    /// <summary>
    /// Callers can bind early through the vtable or late through IDispatch. Late-bound calls use
    /// the DispId numbers below, so renumbering or reusing one changes which member such a caller
    /// invokes.
    /// </summary>
    [ComVisible(true)]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    [Guid("EE2299AE-BF57-4767-AA0E-32F8D8F9D112")]
    
    // This enables us to access the values passed from VBA to the C# LIW
    public interface IXLinkItemsEventHandlers
    {
        
        #region Event Handler Declarations
        [DispId(1)]
        void ViewSource(Boolean updateFormulaBar);
        [DispId(2)]
        void EditSource();
        [DispId(3)]
        void UnLink();
        [DispId(4)]
        Boolean OnlyLimboSelected();
        [DispId(5)]
        string FileFullName();
        [DispId(6)]
        void ItemClicked(Boolean updateFormulaBar);
        [DispId(7)]
        void Approve();
        [DispId(8)]
        void CloseLiw();
        [DispId(9)]
        void EditDocDefn(int fileIndex);
        [DispId(10)]
        void UpdateList();
        [DispId(11)]
        void HelpClick(int winHwnd);
        [DispId(12)]
        void SaveFormState(int top, int left, int height, int width);
        [DispId(13)]
        void SelectAll();
        [DispId(14)]
        void AutoFit();
        [DispId(15)]
        void MaxMinWidth();
        [DispId(16)]
        void RestoreFormState();                
        #endregion 
    }
    #endregion

    #region IXLinkItemsEventHandlersEnhanced Interface
    // This interface is required to support enhanced features on enhanced
    // clients.
    public interface
      IXLinkItemsEventHandlersEnhanced : IXLinkItemsEventHandlers
    {
      /// <summary>
      /// The read-only flags and export methods here carry no DispIds of their own.
      /// </summary>
      Boolean SelectionSupportsSourceOperation { get; }
      Boolean OnlyCommentsOrContextLinksSelected { get; }
      Boolean AnyCommentsOrContextLinksAvailable { get; }
      Boolean AnyCommentsOrContextLinksSelected { get; }
      Boolean SelectionSupportsUnlinkOperation { get; }
      void ExportSelectedCommentsAndContextLinks();
      void ExportAllCommentsAndContextLinks();
    }
    #endregion
}
