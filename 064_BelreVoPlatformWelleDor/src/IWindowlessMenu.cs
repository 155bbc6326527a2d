using System;
using System.Runtime.InteropServices;

namespace BelreVo.Platform.WelleDor
{
    /// <summary>
    /// Interface encapsulating a windowless control menu
    /// </summary>
    [ComImport]
	[InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]
	[GuidAttribute("7E1C5AAD-9F79-4e9b-830C-7BC42B5EC88C")]
	[TypeLibTypeAttribute(TypeLibTypeFlags.FOleAutomation)]
	internal interface IWindowlessMenu
	{
		/// <summary>
		/// Retrieve the number of items in the pop-up menu 
		/// </summary>
		/// <returns>Number of entries</returns>
		uint GetMenuItemCount();

		/// <summary>
		/// Retrieve menu item for the specified index
		/// </summary>
		/// <param name="index">Index</param>
		[return: MarshalAs(UnmanagedType.Interface)]
        IWindowlessMenuItem GetMenuItem(int index);
    }
}
