using System.Runtime.InteropServices;

namespace DMInterfaces
{
    /// <summary>
    /// The following GUID from our IDL file is used as an identifier across the systems
    /// where Delcaration ID is the CLSID (Class ID) and ImplementationID is the IID (Interface ID). 
    /// </summary>
    [ComVisible(true)]
    [Guid("84D7386C-B93A-400A-A873-1535BE0E8E15")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IRedoUndoHandler
    {
        /// <summary>
        /// Callback contract the undo controller invokes; DispIds must remain stable.
        /// </summary>
        [DispId(1)]
        string DMProductName { get; }

        [DispId(2)]
        void RunMacro(string macroName);

        /// <summary>
        /// Returns whether auto-coloring should be skipped for the given color value.
        /// </summary>
        [DispId(3)]
        bool DoNotAutoColor(int color);
    }
}
