using System;
using System.Runtime.InteropServices;

namespace BelreVo.Platform.Presentation
{
    /// <summary>
    /// Enumeration to specify the dialog's modality.
    /// </summary>
    public enum MessageBoxModality
    {
        /// <summary>
        /// Application modal
        /// </summary>
        ApplModal = 0x00000000,
        /// <summary>
        /// System modal
        /// </summary>
        SystemModal = 0x00001000,
        /// <summary>
        /// Task modal
        /// </summary>
        TaskModal = 0x00002000
    }

    /// <summary>
    /// Enumeration to specify the dialog's optional behaviors.
    /// </summary>
    [Flags]
    public enum MessageBoxOptionsEx
    {
        /// <summary>
        /// None
        /// </summary>
        None = 0x00000000,
        /// <summary>
        /// Sets the foreground attribute of the dialog's window.
        /// </summary>
        SetForeground = 0x00010000,
        /// <summary>
        /// Specifies that the message box is created with the WS_EX_TOPMOST window style.
        /// </summary>
        TopMost = 0x00040000
    }

    /// <summary>
    /// Window rectangle in screen coordinates.
    /// </summary>
    internal struct ManagedRect
    {
        /// <summary>
        /// Field order must stay Left, Top, Right, Bottom, because the native RECT is marshalled
        /// sequentially into these four ints.
        /// </summary>
        public int Left;
        public int Top;
        public int Right;
        public int Bottom;
    }

    /// <summary>
    /// P/Invoke calls to native User32.dll functions
    /// </summary>
    internal static class User32
    {
        /// <summary>
        /// Retrieves the dimensions of the bounding rectangle of the specified window. The dimensions are given in screen coordinates that are relative to the upper-left corner of the screen.
        /// </summary>
        /// <param name="hWnd">Handle to window to get dimensions of</param>
        /// <param name="rect">Struct that contains dimensions when method returns</param>
        /// <returns>True iff method was successful</returns>
        [DllImport("User32.dll", SetLastError = true)]
        public static extern bool GetWindowRect(IntPtr hWnd, out ManagedRect rect);

        /// <summary>
        /// Determines whether the window is minimized iconic.
        /// </summary>
        /// <param name="hWnd">Handle to window to check</param>
        /// <returns>True iff window is minimized</returns>
        [DllImport("User32.dll", SetLastError = true)]
        public static extern bool IsIconic(IntPtr hWnd);

        /// <summary>
        /// Retrieves the parent window. Don't use to get owner window.
        /// </summary>
        /// <param name="hWnd">Handle to window</param>
        /// <returns>Handle to the parent window if successful, else IntPtr.Zero</returns>
        [DllImport("User32.dll", SetLastError = true)]
        public static extern IntPtr GetParent(IntPtr hWnd);

        /// <summary>
        /// Creates and displays a message box.
        /// </summary>
        /// <param name="hWnd"> A handle to the owner window of the message box to be created. If this parameter is NULL, the message box has no owner window. </param>
        /// <param name="lpText"> The message to be displayed. If the string consists of more than one line, you can separate the lines using a carriage return and/or linefeed character between each line. </param>
        /// <param name="lpCaption"> The dialog box title. If this parameter is NULL, the default title Error is used.</param>
        /// <param name="uType"> The contents and behavior of the dialog box. This parameter can be a combination of flags from the groups of flags described in the Remarks section. To indicate the buttons displayed in the message box, specify one of the following values. </param>
        /// <returns>If a message box has a Cancel button, the function returns the IDCANCEL value if either the ESC key is pressed or the Cancel button is selected. If the message box has no Cancel button, pressing ESC has no effect.</returns>
        [DllImport("User32.dll", SetLastError = true)]
        public static extern int MessageBox(IntPtr hWnd, string lpText, string lpCaption, uint uType);
    }
}
