using System;
using System.Runtime.InteropServices;

namespace PelvaRio
{
    /// <summary>
    /// The GUIDs and the IUnknown layout form a binary contract for COM callers, so member order
    /// and signatures must not change.
    /// </summary>
    [ComVisible(true)]
    [Guid("572B219A-0579-455E-9CCB-C664A0642D96")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IDisplayDialog
    {
        [DispId(1)]
        bool ShowDialog();

        [DispId(2)]
        bool ShowDialogWithOptions(IntPtr parentHandle);

        [DispId(3)]
        void InitializeOnMainThread();

        /// <summary>
        /// Returns a bool, so a caller can tell whether the dialog finished within the timeout.
        /// </summary>
        [DispId(4)]
        bool WaitForDialog(Int32 timeout);

        [DispId(5)]
        bool IsAuthenticationInProgress();

        [DispId(6)]
        bool ActivateExistingDialog();

        [DispId(7)]
        void SetDefaultParentHandle(IntPtr parentHandle);
    }

    /// <summary>
    /// Adds the non-modal dialog, whose callback is told when the user is authenticated.
    /// </summary>
    [ComVisible(true)]
    [Guid("3D0B6E4A-8C21-4F57-9A3E-5B7C2D14E690")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IDisplayDialog2 : IDisplayDialog
    {
        [DispId(8)]
        void ShowNonModalDialog(IAuthDialogCallback callback);
    }

    /// <summary>
    /// Told by a non-modal dialog once the user has been authenticated.
    /// </summary>
    [ComVisible(true)]
    [Guid("B6A41F2C-7D93-4E08-8C15-2E9F0A7D3B61")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IAuthDialogCallback
    {
        void OnAuthenticated();
    }

    /// <summary>
    /// Extends IDisplayDialog2, and its DispIds start at 9 to continue that numbering.
    /// </summary>
    [ComVisible(true)]
    [Guid("E823820F-B112-4E89-BB38-8657972CF8BF")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IDisplayDialog3 : IDisplayDialog2
    {
        /// <summary>
        ///  Prompts the user for proxy credentials.
        /// </summary>
        /// <param name="parentHandle">The parent window that this dialog should display over.</param>
        [DispId(9)]
        bool PromptForProxyCredentials(IntPtr parentHandle);

        [DispId(10)]
        bool PromptForSocksCredentials(IntPtr parentHandle);
    }
}
