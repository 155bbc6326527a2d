using System;
using System.Runtime.InteropServices;

namespace BelreVo.Platform.WelleDor
{
    /// <summary>
    /// Windowless control interface.
    /// </summary>
    [ComImport]
    [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]
    [GuidAttribute("72A03EFC-6848-4577-A25C-F9632A47058C")]
    [TypeLibTypeAttribute(TypeLibTypeFlags.FOleAutomation)]
    internal interface IWindowlessControl
    {
        /// <summary>
        /// Key down interface
        /// </summary>
        /// <param name="nChar">Virtual key code</param>
        /// <param name="nRepCount">How many times the key is repeated</param>
        /// <param name="nFlags">Special key flags</param>
        void KeyDown(uint nChar, uint nRepCount, uint nFlags);

        /// <summary>
        /// Key up interface
        /// </summary>
        /// <param name="nChar">Virtual key code</param>
        /// <param name="nRepCount">How many times the key is repeated</param>
        /// <param name="nFlags">Special key flags</param>
        void KeyUp(uint nChar, uint nRepCount, uint nFlags);

        /// <summary>
        /// System key down interface
        /// </summary>
        /// <param name="nChar">Virtual key code</param>
        /// <param name="nRepCount">How many times the key is repeated</param>
        /// <param name="nFlags">Special key flags</param>
        void SysKeyDown(uint nChar, uint nRepCount, uint nFlags);

        /// <summary>
        /// System key up interface
        /// </summary>
        /// <param name="nChar">Virtual key code</param>
        /// <param name="nRepCount">How many times the key is repeated</param>
        /// <param name="nFlags">Special key flags</param>
        void SysKeyUp(uint nChar, uint nRepCount, uint nFlags);

        /// <summary>
        /// Left button down interface
        /// </summary>
        /// <param name="Flags">Modifier flags</param>
        /// <param name="X">X Position</param>
        /// <param name="Y">Y position</param>
        void LeftButtonDown(uint Flags, int X, int Y);

        /// <summary>
        /// Left button double click interface
        /// </summary>
        /// <param name="Flags">Modifier flags</param>
        /// <param name="X">X Position</param>
        /// <param name="Y">Y position</param>
        void LeftButtonDoubleClick(uint Flags, int X, int Y);

        /// <summary>
        /// Left button up interface
        /// </summary>
        /// <param name="Flags">Modifier flags</param>
        /// <param name="X">X Position</param>
        /// <param name="Y">Y position</param>
        void LeftButtonUp(uint Flags, int X, int Y);

        /// <summary>
        /// Middle button down interface
        /// </summary>
        /// <param name="Flags">Modifier flags</param>
        /// <param name="X">X Position</param>
        /// <param name="Y">Y position</param>
        void MiddleButtonDown(uint Flags, int X, int Y);

        /// <summary>
        /// Middle button double click interface
        /// </summary>
        /// <param name="Flags">Modifier flags</param>
        /// <param name="X">X Position</param>
        /// <param name="Y">Y position</param>
        void MiddleButtonDoubleClick(uint Flags, int X, int Y);

        /// <summary>
        /// Middle button up interface
        /// </summary>
        /// <param name="Flags">Modifier flags</param>
        /// <param name="X">X Position</param>
        /// <param name="Y">Y position</param>
        void MiddleButtonUp(uint Flags, int X, int Y);

        /// <summary>
        /// Right button down interface
        /// </summary>
        /// <param name="Flags">Modifier flags</param>
        /// <param name="X">X Position</param>
        /// <param name="Y">Y position</param>
        void RightButtonDown(uint Flags, int X, int Y);

        /// <summary>
        /// Right button double click interface
        /// </summary>
        /// <param name="Flags">Modifier flags</param>
        /// <param name="X">X Position</param>
        /// <param name="Y">Y position</param>
        void RightButtonDoubleClick(uint Flags, int X, int Y);

        /// <summary>
        /// Right button up interface
        /// </summary>
        /// <param name="Flags">Modifier flags</param>
        /// <param name="X">X Position</param>
        /// <param name="Y">Y position</param>
        void RightButtonUp(uint Flags, int X, int Y);

        /// <summary>
        /// Mouse move interface
        /// </summary>
        /// <param name="Flags">Modifier flags</param>
        /// <param name="X">X Position</param>
        /// <param name="Y">Y position</param>
        void MouseMove(uint Flags, int X, int Y);

        /// <summary>
        /// Mouse leave interface
        /// </summary>
        void MouseLeave();

        /// <summary>
        /// Mouse wheel interface
        /// </summary>
        /// <param name="Flags">Modifier flags</param>
        /// <param name="delta">Delta value of the wheel rotation</param>
        /// <returns>True if the event must be processed by the host</returns>
        bool MouseWheel(uint Flags, short delta, int X, int Y);

        /// <summary>
        /// Menu ID processing interface
        /// </summary>
        /// <param name="nID">The menu item selected</param>
        void ProcessMenuID(uint nID); // Process Popup Menu ID

        /// <summary>
        /// Render interface
        /// </summary>
        /// <param name="hBitmap">Bitmap handle</param>
        /// <param name="Width">Bitmap width</param>
        /// <param name="Height">Bitmap height</param>
        void Render(System.Runtime.InteropServices.SafeHandle hBitmap, int Width, int Height);

        /// <summary>
        /// Set chart size
        /// </summary>
        /// <param name="Width">Horizontal dimension</param>
        /// <param name="Height">Vertical dimenion</param>
        /// <remarks>Units of the arguments are in device pixels.</remarks>
        void SetSize(int Width, int Height);

        /// <summary>
        /// Attaches the windowless control to its host
        /// </summary>
        /// <param name="Host">Host interface (<see cref="IWindowlessHost"/>)</param>
        void SetHost(
            [MarshalAs(UnmanagedType.Interface)]
                IWindowlessHost Host);

        /// <summary>
        /// Configure the control with a window handle
        /// </summary>
        /// <param name="hwnd">Handle of the host window</param>
        void SetHostHwnd(IntPtr hwnd);

        /// <summary>
        /// Handling of timer events
        /// </summary>
        /// <param name="timerID">Timer ordinal</param>
        void DispatchTimerEvent(uint timerID);

        /// <summary>
        /// Delegation of cursor duties
        /// </summary>
        /// <param name="hwnd">Window handle to set the cursor on</param>
        void SetCursor(IntPtr hwnd);
    }
}
