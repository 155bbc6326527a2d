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
