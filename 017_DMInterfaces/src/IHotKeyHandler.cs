using System.Runtime.InteropServices;

namespace DMInterfaces
{
	/// <summary>
	/// The following GUID from our IDL file is used as an identifier across the systems
	/// where Delcaration ID is the CLSID (Class ID) and ImplementationID is the IID (Interface ID). 
	/// </summary>
	[ComVisible(true)]
	[Guid("629D4A69-8B1A-4AB9-8D02-15317FC33A01")]
	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	public interface IHotKeyHandler
	{
		/// <summary>
		/// Dual COM interface implemented by each product; the DispIds must stay stable for
		/// late-bound calls.
		/// </summary>
		[DispId(1)]
		string DMProductName
		{
			get;
		}

		[DispId(2)]
		string SamplesFileFullName();

		[DispId(3)]
		void UpdateExamplesFile(bool keys);

		[DispId(4)]
		void ShowSample(string rangeName);

		[DispId(5)]
		void UpdateUserSettings();

		[DispId(6)]
		void UpdateXmlAutoColorSettings();

		/// <summary>
		/// Passed by ref as an object, typically a variant array, so the handler can both read and
		/// replace the array.
		/// </summary>
		[DispId(7)]
		void DisplayKeyArray([In, Out] ref object vKeyArray);

		[DispId(8)]
		void DisplayMacroArray([In, Out] ref object vMacroArray);

		[DispId(9)]
		void DisplayHotKeyArray([In, Out] ref object vHotKeyArray);

		[DispId(10)]
		string GetMenuID(bool vButtonOnly);

		[DispId(11)]
		void UpdateCtrlEnter(bool vCtrlEnter, bool vCtrlShiftEnter);

		[DispId(12)]
		bool RunMacro(string vMacroIndex, string vMacroType);

		/// <summary>
		/// Looks a macro up by action ID and permanent name instead of the index used by RunMacro.
		/// </summary>
		[DispId(13)]
		bool RunMacroByActionID(string vActionID, string vMacroPermanentName, string vMacroType);

		[DispId(14)]
		string OfficeVersion { get; }

		[DispId(15)]
		bool SubmitHotKeyEvent(string vActionID);

		[DispId(16)]
		bool CheckResourceFromApp(string vResource);

		[DispId(17)]
		bool DoDMPasteIfNecessary();
	}
}
