using System.Runtime.InteropServices;

namespace BelreVo.Platform.WelleDor
{
    /// <summary>
    /// Interface of a windowless menu item
    /// </summary>
    [ComImport]
	[InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]
	[GuidAttribute("72AAEF09-7A51-4a6c-B7EC-D7CD06D424DD")]
	[TypeLibTypeAttribute(TypeLibTypeFlags.FOleAutomation)]
	internal interface IWindowlessMenuItem
	{
		/// <summary>
		/// Identifier of the item for menu command processing
		/// </summary>
		uint GetID();

		/// <summary>
		/// Heading string for the item
		/// </summary>
		[return: MarshalAs(UnmanagedType.BStr)]
		string GetHeading();

		/// <summary>
		/// Indicates if the item is checked
		/// </summary>
		bool GetIsChecked();

		/// <summary>
		/// Indicates if the item is enabled
		/// </summary>
		bool GetIsEnabled();

		/// <summary>
		/// Indicates if the item is a separator
		/// </summary>
		bool GetIsSeparator();

		/// <summary>
		/// If the item is a cascading item return its sub-menu 
		/// </summary>
		[return: MarshalAs(UnmanagedType.Interface)]
		IWindowlessMenu GetSubMenu();
	} 
}
