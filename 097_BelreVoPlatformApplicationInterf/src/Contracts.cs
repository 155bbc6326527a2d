#region using
using System;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Interop;

using BelreVo.Interop.MelsaTor;
using BelreVo.Platform.ApplicationInterface.Scripting;
#endregion

namespace BelreVo.Platform.ApplicationInterface
{
	/// <summary>
	/// Describes operations of an IApplicationUnmanaged object
	/// </summary>
	[Guid("7C640CFA-3DB3-4093-BFE1-CB4182CAA421"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), ComVisible(true)]
	public interface IApplicationNative
	{
		/// <summary>
		/// Strings crossing COM in this interface are marshalled as BSTR so unmanaged callers
		/// allocate and free them with the COM string allocator.
		/// </summary>
		object Poke([System.Runtime.InteropServices.MarshalAs(UnmanagedType.BStr)] string msg);

		void UpdateSymbol([System.Runtime.InteropServices.MarshalAs(UnmanagedType.BStr)] string symbol);

		/// <summary>
		/// VARIANT_BOOL is used so an unmanaged host sees the COM convention of -1 for true and 0
		/// for false in both the argument and the result.
		/// </summary>
		[return: System.Runtime.InteropServices.MarshalAs(UnmanagedType.VariantBool)]
		bool CanClose([System.Runtime.InteropServices.MarshalAs(UnmanagedType.VariantBool)] bool hostSavePending);

		void Save();

		void UpdateSymbols([MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_BSTR)] string[] symbols);

		void SetProperty(ComponentProperties_t prop, object val);

		/// <summary>
		/// PreserveSig returns the int directly to the caller instead of converting a failing
		/// HRESULT into an exception.
		/// </summary>
		[return: System.Runtime.InteropServices.MarshalAs( UnmanagedType.I4 )] [PreserveSig]
		int IsDirty();

		void Print();

		void Download();

		/// <summary>
		/// PreserveSig, so the returned int reaches the host unchanged rather than being mapped to
		/// an exception.
		/// </summary>
		[return: System.Runtime.InteropServices.MarshalAs( UnmanagedType.I4 )] [PreserveSig]
		int Zoom([In] ZoomAction_t action);

		void RefreshData();

		void UpdateProperties([In] IArgsMap args);

		[return: MarshalAs( UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_BSTR )]
		string[] EnumScriptActions();

		/// <summary>
		/// Runs the named action; the outcome is reported through the event sink's
		/// FireScriptActionCompleteEvent rather than a return value.
		/// </summary>
		void RunScriptAction([MarshalAs( UnmanagedType.BStr )] string actionType, IArgsMap args,
			[MarshalAs( UnmanagedType.BStr )] string ticker, [MarshalAs( UnmanagedType.BStr )] string @file);

		void OnExportToScript(IArgsMap args);

		void SetPropertyBag(IArgsMap props);

		void SetController([MarshalAs( UnmanagedType.Interface )] IMelsaTorController controller);

		/// <summary>
		/// Untyped SafeArray of VARIANTs, so each element has to be checked for its actual type on
		/// arrival.
		/// </summary>
		void SetActivePortfolios([MarshalAs( UnmanagedType.SafeArray )] object[] argsMapArray);

		void OpenOptionsDialog();

		void OpenSelectedDocument();

		void SetFocusOnIdentifierWidget();

		/// <summary>
		/// Declared on the COM contract so the host can release component resources explicitly
		/// instead of relying on garbage collection.
		/// </summary>
		void Dispose();

		void OnScreenPositionChanging();

		void Action(string action, [MarshalAs(UnmanagedType.BStr)] string payload);
	};

	/// <summary>
	/// Contracts for IApplicationLoader
	/// </summary>
	[Guid("548E758B-85D9-46c1-B188-D5268B02B4F8"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), ComVisible(true)]
	public interface IApplicationLoader
	{
		/// <summary>
		/// Both the window and the application are returned through out parameters from a single
		/// call, so the host gets them together for one assembly.
		/// </summary>
		void Load(string assembly, IntPtr hwnd, IEventSinkNative eventSink, out IHostedWindowNative window, out IApplicationNative app);

		int ExecuteAssembly( string assembly, [MarshalAs( UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_BSTR )] string[] args );

		int ExecuteAssemblyFrom( string path, [MarshalAs( UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_BSTR )] string[] args );
	}

	/// <summary>
	/// Defines the contract of an event sink interface that can be implemented by the
	/// client which includes simple events. This interface could be implemented on any object.
	/// </summary>
	/// <remarks>
	/// This *cannot* be changed without fixing the following places:
	/// Composite App Api
	/// </remarks>
	[Guid("C4A76544-126D-4016-BC89-56A5DC3EADFF"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), ComVisible(true)]
	public interface IEventSinkNative
	{
		/// <summary>
		/// Fires the caption changed event.
		/// </summary>
		/// <param name="newCaption">The new caption.</param>
		/// <remarks>If using IInPlaceNotify in your object you should not be using this, instead it the object should
		/// tell the contianer when the caption changed.</remarks>
		void FireCaptionChangedEvent([MarshalAs( UnmanagedType.BStr )] string newCaption);


        /// <summary>
        /// Fires the symbol changed event.
        /// </summary>
        /// <param name="newSymbol">The new symbol.</param>
		void FireSymbolChangedEvent([MarshalAs( UnmanagedType.BStr )] string newSymbol);

        /// <summary>
        /// Fires the context menu event.
        /// </summary>
        /// <param name="contextMenu">The context menu.</param>
		void FireContextMenuEvent([MarshalAs( UnmanagedType.Interface )] IMenu contextMenu);

        /// <summary>
        /// Fires the request close event.
        /// </summary>
	    void FireRequestCloseEvent();

        /// <summary>
        /// Fires the symbols changed event.
        /// </summary>
        /// <param name="newSymbols">The new symbols.</param>
		void FireSymbolsChangedEvent([MarshalAs( UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_BSTR )]
			string[] newSymbols);

        /// <summary>
        /// Fires the update property event.
        /// </summary>
        /// <param name="prop">The prop.</param>
        /// <param name="val">The val.</param>
		void FireUpdatePropertyEvent( ComponentProperties_t prop, object val );
        
        /// <summary>
        /// Fires the Script Action Complete event
        /// </summary>
        /// <param name="success">Whether the script action succeeded</param>
        /// <param name="errMsg">Error message of the script action</param>
        void FireScriptActionCompleteEvent([MarshalAs(UnmanagedType.I1)] bool success, [MarshalAs(UnmanagedType.BStr)] string errMsg);

        /// <summary>
        /// Fires the portfolios changed event
        /// </summary>
        /// <param name="portfolios">New list of portfolios</param>
        void FirePortfoliosChangedEvent([MarshalAs( UnmanagedType.SafeArray )] object[] portfolios);

	};


	/// <summary>
	/// Basic IHostedWindow implementation contract (IHostedWindowNative is a specific .NET interop implementation)
	/// </summary>
	public interface IHostedWindow
	{
		/// <summary>
		/// Closed event.
		/// </summary>
		event EventHandler Closed;
		/// <summary>
		/// Raised when the hosted window gains or loses activation; Closed is documented separately
		/// above.
		/// </summary>
		event EventHandler Activated;
		event EventHandler Deactivated;

		/// <summary>
		/// Set the size of the window.
		/// </summary>
		/// <param name="width">The width in pixels.</param>
		/// <param name="height">The height in pixels.</param>
		void SetExtent( double width, double height );

		/// <summary>
		/// Handle shortcut keys.
		/// </summary>
		/// <param name="msg">The MSG struct.</param>
		/// <returns>Returns true if the message was translated properly.</returns>
		bool TranslateAccelerator( MSG msg );

		/// <summary>
		/// Get the window instance.
		/// </summary>
		/// <returns>The window instance.</returns>
		IntPtr GetWindow();
	};

	/// <summary>
	/// Describes the operations of an IHostedWindow
	/// </summary>
	[Guid("36F7724D-9F78-446a-A5E6-7B30CB7FCDDE"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), ComVisible(true)]
	public interface IHostedWindowNative
	{
		/// <summary>
		/// Integer pixels here, while IHostedWindow.SetExtent takes doubles, so a conversion
		/// happens between the two contracts.
		/// </summary>
		void SetExtent( int width, int height );

		/// <summary>
		/// Returned as a raw int under PreserveSig, so the host's message loop can test the code
		/// itself and no exception is thrown.
		/// </summary>
		[return: System.Runtime.InteropServices.MarshalAs( UnmanagedType.I4 )][PreserveSig]
		int TranslateAccelerator( ref Win32MSG pMsg );

		IntPtr GetWindow();
	};

	// The Win32MSG type exists because the olemsg32 message contains a ptr to
	// another structure and we don't want that.
	[StructLayout(LayoutKind.Sequential, Pack=8, CharSet=CharSet.Ansi)]
	public struct Win32MSG
	{
		/// <summary>
		/// The field order and Pack=8 set the memory layout that unmanaged callers pass by
		/// reference; reordering or resizing a field breaks the interop.
		/// </summary>
		public IntPtr hwnd;
		public int message;
		public IntPtr wParam;
		public IntPtr lParam;
		public int time;
		public POINTAPI pt;
	};

	/// <summary>
	/// Two 32-bit ints in sequence, matching the Win32 POINT layout embedded in Win32MSG.
	/// </summary>
	[StructLayout(LayoutKind.Sequential, Pack=8, CharSet=CharSet.Ansi)]
	public struct POINTAPI
	{
		public int x;
		public int y;	
	};
}
