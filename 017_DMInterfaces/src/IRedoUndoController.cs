using System.Runtime.InteropServices;

namespace DMInterfaces
{
    /// <summary>
    /// The following GUID from our IDL file is used as an identifier across the systems
    /// where Delcaration ID is the CLSID (Class ID) and ImplementationID is the IID (Interface ID). 
    /// </summary>
    [ComVisible(true)]
    [Guid("7164633E-5252-401B-BCA7-CA16925C18C0")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IRedoUndoController
    {
        /// <summary>
        /// Registers a handler per product name; the bool reports whether the subscription was
        /// accepted.
        /// </summary>
        [DispId(1)]
        bool Subscribe(
            string productname, 
            IRedoUndoHandler handler);

        [DispId(2)]
        void SetGenericUndo();

        [DispId(3)]
        void CaptureGenericUndo(object range, string undoEntryText);

        [DispId(4)]
        void ClearStacks();

        [DispId(5)]
        void CaptureTransparentUndo();

        [DispId(6)]
        void DMUndo();

        [DispId(7)]
        void DMRedo();

        /// <summary>
        /// Same as CaptureGenericUndo plus a flags integer; a new DispId keeps the original slot
        /// compatible for existing callers.
        /// </summary>
        [DispId(8)]
        void CaptureGenericUndo2(object range, string undoEntryText, int captureFlags);
    }
}
