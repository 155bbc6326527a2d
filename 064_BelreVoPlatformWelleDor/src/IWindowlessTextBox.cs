/*
 * COM interface a native text box exposes to its WPF editor: style values the editor copies, plus
 * change, cancel and commit notifications it sends back.
 */
using System.Runtime.InteropServices;

namespace BelreVo.Platform.WelleDor
{
    [ComImport]
	[InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]
	[GuidAttribute("9A873F0D-B57A-40D0-B750-2EDA7FA63051")]
	[TypeLibTypeAttribute(TypeLibTypeFlags.FOleAutomation)]
	internal interface IWindowlessTextBox
	{
		LOGFONT GetLogFontW();
		int GetBGColor();
		int GetFontColor();
		int GetMargin();
		double GetFontScale();
		long GetTextAlignment();
		void OnTextChanged();
		void OnTextCanceled();
		void OnTextComitted();
	} 
}
