using System.Runtime.InteropServices;

namespace BelreVo.Platform.WelleDor
{
    /// <summary>
    /// Interface that a windowless control's host implements.
    /// </summary>
    [ComImport]
	[InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]
	[GuidAttribute("5F68CB48-97C4-456d-BEAF-FA88CFDC3969")]
	[TypeLibTypeAttribute(TypeLibTypeFlags.FOleAutomation)]
	internal interface IWindowlessHost
	{
		/// <summary>
		/// Sets the focus to the host window of the control. The host should send appropriate mouse events to the control as long as it is in focus.
		/// </summary>
		void SetFocus();

		/// <summary>
		/// Sets capture to the host window of the control so that the control can receive all mouse event. 
		/// </summary>
		void SetCapture();

		/// <summary>
		/// Releases capture of the mouse.
		/// </summary>
		void ReleaseCapture(); 

		/// <summary>
		/// Invalidates the specified region in the bounds of the control.
		/// </summary>
		/// <remarks>An invalidated region gets painted during Windows UpdateWindow.</remarks>
		void Invalidate();

		/// <summary>
		/// Updates the control window if there is an invalidated region.
		/// </summary>
		void UpdateWindow();

		/// <summary>
		/// Displays a pop-up menu in response to a right mouse click.
		/// </summary>
		/// <param name="Menu">Pop-up menu definition</param>
		/// <returns>True if the host has handled the menu</returns>
		/// <remarks>
		/// <para>Windowless controls do not maintain a right-click menu. This method notifies the host to potentially display a pop-up menu that the host may create.
		/// </para>
		/// <para>If ShowMenu returns false, the caller must destroy the menu after the call returns.</para>
		/// </remarks>
		bool ShowMenu(
            [MarshalAs(UnmanagedType.Interface)]
                IWindowlessMenu Menu);

		/// <summary>
		/// Sets a application-defined timer. 
		/// </summary>
		/// <param name="timerID">Timer ID</param>
		/// <param name="duration">Duration in milliseconds allowed before the timer going off</param>
		/// <returns>Always TRUE</returns>
        uint SetTimer(uint timerID, uint duration);

		/// <summary>
		/// Kills an application-defined timer.
		/// </summary>
		/// <param name="timerID">Timer ID</param>
		/// <returns>True if timer was running</returns>
		bool KillTimer(uint timerID);

		/// <summary>
		/// Retrieves the boundary rectangle of the control
		/// </summary>
		/// <returns>Bounds rectangle (<see cref="RECT"/>)</returns>
        RECT GetBounds();

		/// <summary>
		/// Sets cursor for the control
		/// </summary>
		/// <param name="cursorName">Cursor name</param>
		/// <returns>True if the setting was successful</returns>
		/// <remarks>
		/// Use cursor names from MSDN for the loading, may be from standard resource, or file path. See LoadCursor, LoadCursorFromFile. The commonly used cursor names also work, like IDC_APPSTARTING, IDC_ARROW, IDC_CROSS, IDC_IBEAM, etc. 
		/// </remarks>
        bool SetCursor(string cursorName);
	}
}
