using System.Runtime.InteropServices;

namespace DMInterfaces
{
    /// <summary>
    /// The following GUID from our IDL file is used as an identifier across the systems
    /// where Delcaration ID is the CLSID (Class ID) and ImplementationID is the IID (Interface ID). 
    /// </summary>
    [ComVisible(true)]
    [Guid("389E085B-1273-4FD6-995B-4DB8F7BD883F")]
    [InterfaceType(ComInterfaceType.InterfaceIsDual)] 
    public interface IHotKeyController
    {
        /// <summary>
        /// DispIds fix the late-bound call slots for COM clients; renumbering or reordering members
        /// breaks existing callers.
        /// </summary>
        [DispId(1)]
        string Subscribe(
            string productCodeName,
            string friendlyName,
            IHotKeyHandler handler,
            int hWnd);

        /// <summary>
        /// When shouldSaveToXml is true the hotkey is also persisted, otherwise the change stays in
        /// memory only.
        /// </summary>
        [DispId(2)]
        bool AddHotkey(
            string actionId, 
            string permanentName, 
            string friendlyName, 
            string keyCombo, 
            string category, 
            string productName, 
            string comments, 
            bool shouldSaveToXml);

        /// <summary>
        /// The parent handle is passed as object so COM callers can marshal it in whatever form
        /// they hold.
        /// </summary>
        [DispId(3)]
        void ShowHotKeyManager(object parentWindowHandle);

        [DispId(4)]
        void SaveMacroCollectionToXml(string fileFullName);

        [DispId(5)]
        string[] GetHotKeyStringByApplication(string productName);

        /// <summary>
        /// Mirrors AddHotkey: shouldSaveToXml decides whether the removal is persisted.
        /// </summary>
        [DispId(6)]
        bool RemoveHotKey(string hotkeyName, bool shouldSaveToXml);
    }
}
