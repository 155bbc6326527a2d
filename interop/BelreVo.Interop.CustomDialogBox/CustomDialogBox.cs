// The program's dialog interface (CustomDialogBox), written from its callers; the dialogs
// themselves are BelreVo.Utilities.Atlas.CustomDialog, which implements ICustomDialog.
using System;
using System.Runtime.InteropServices;

namespace BelreVo.Interop.CustomDialogBox
{
    /// <summary>
    /// Values follow BelreVo.Utilities.Atlas.IconType, which they are cast to.
    /// </summary>
    public enum ICON_TYPE
    {
    }

    /// <summary>
    /// Values start at 1, so the enum's default of 0 names no error; ShowKnowledgeBaseErrDialog
    /// takes one of these along with a free-text message.
    /// </summary>
    public enum KNOWLEDGE_BASE_ERROR
    {
        KBE_ATLAS_EXCEL_ADD_IN_INIT_ERROR = 1,
        KBE_ATLAS_EXCEL_ADD_IN_INIT_FAILURE = 2,
        KBE_SETTINGS_INFRA_MISSING_ERROR = 3,
        KBE_SETTINGS_INFRA_MISSING_TIMEOUT = 4,
        KBE_UNSUPPORTED_NET_VERSION = 5,
    }

    /// <summary>
    /// Because the interface derives from IUnknown only, late-bound callers that go through
    /// IDispatch cannot reach these methods; callers bind early through this GUID.
    /// </summary>
    [Guid("E2A73C58-9F16-4B0D-8C4E-5D7B1A3F6E90")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface ICustomDialog
    {
        /// <summary>
        /// btnLabel is an untyped Array, so the button labels cross COM as a SAFEARRAY;
        /// acceptBtnIdxArg and cancelBtnIdxArg are indices into that array.
        /// </summary>
        uint ShowDialog(string caption, string message, Array btnLabel, ICON_TYPE iconType,
            uint acceptBtnIdxArg, uint cancelBtnIdxArg, bool useHyperlinkedText);

        /// <summary>
        /// The check box state comes back through the out parameter, separately from the uint
        /// result.
        /// </summary>
        uint ShowDialogWithCheckBox(string caption, string message, Array btnLabel, ICON_TYPE iconType,
            uint acceptBtnIdxArg, uint cancelBtnIdxArg, string checkBoxMessage, out bool isCheckBoxChecked);

        void ShowKnowledgeBaseErrDialog(KNOWLEDGE_BASE_ERROR kbError, string message);

        uint ShowDialogWithRegistryPersistentCheckBox(string caption, string message, Array btnLabel, ICON_TYPE iconType,
            uint acceptBtnIdxArg, uint cancelBtnIdxArg, string checkBoxMessage,
            string regKeyPath, string regValueName, int compareValue);
    }
}
