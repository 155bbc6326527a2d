/*
 * Receives the selection object's event callbacks and hands each one to a managed delegate. The
 * event provider creates one instance per subscription, passes it to Advise, and fills in one
 * delegate field plus the returned cookie. Callbacks for the other five events find null fields
 * and do nothing. The six delegate types at the end give those fields their signatures and are
 * hidden from COM.
 */
namespace BelreVo.Interop.MidaTia {
	using System.Runtime.InteropServices;
	
	
	/// <summary>
	/// With no class interface and FHidden set, COM sees this object only through the
	/// _ISelectionAPIEvents interface it implements.
	/// </summary>
	[global::System.Runtime.InteropServices.ClassInterfaceAttribute(global::System.Runtime.InteropServices.ClassInterfaceType.None)]
	[global::System.Runtime.InteropServices.TypeLibTypeAttribute(global::System.Runtime.InteropServices.TypeLibTypeFlags.FHidden)]
	public sealed class _ISelectionAPIEvents_SinkHelper : BelreVo.Interop.MidaTia._ISelectionAPIEvents {
		
		public BelreVo.Interop.MidaTia._ISelectionAPIEvents_ChangedValuesEventHandler m_ChangedValuesDelegate;
		
		public BelreVo.Interop.MidaTia._ISelectionAPIEvents_ChangedSelectionsEventHandler m_ChangedSelectionsDelegate;
		
		public BelreVo.Interop.MidaTia._ISelectionAPIEvents_RemovedValuesEventHandler m_RemovedValuesDelegate;
		
		public BelreVo.Interop.MidaTia._ISelectionAPIEvents_RemovedSelectionsEventHandler m_RemovedSelectionsDelegate;
		
		public BelreVo.Interop.MidaTia._ISelectionAPIEvents_ClearedAllValuesEventHandler m_ClearedAllValuesDelegate;
		
		public BelreVo.Interop.MidaTia._ISelectionAPIEvents_ClearedAllSelectionsEventHandler m_ClearedAllSelectionsDelegate;
		
		/// <summary>
		/// Holds the cookie returned by IConnectionPoint.Advise; the provider passes it to Unadvise
		/// to detach exactly this sink.
		/// </summary>
		public int m_dwCookie;
		public void ChangedValues() {
			if ((this.m_ChangedValuesDelegate != null)) {
				this.m_ChangedValuesDelegate();
			}
		}
		
		public void ChangedSelections() {
			if ((this.m_ChangedSelectionsDelegate != null)) {
				this.m_ChangedSelectionsDelegate();
			}
		}
		
		/// <summary>
		/// The VARIANT from the COM side is passed to the delegate unchanged, as an object.
		/// </summary>
		public void RemovedValues(object a) {
			if ((this.m_RemovedValuesDelegate != null)) {
				this.m_RemovedValuesDelegate(a);
			}
		}
		
		public void RemovedSelections(object a) {
			if ((this.m_RemovedSelectionsDelegate != null)) {
				this.m_RemovedSelectionsDelegate(a);
			}
		}
		
		public void ClearedAllValues() {
			if ((this.m_ClearedAllValuesDelegate != null)) {
				this.m_ClearedAllValuesDelegate();
			}
		}
		
		public void ClearedAllSelections() {
			if ((this.m_ClearedAllSelectionsDelegate != null)) {
				this.m_ClearedAllSelectionsDelegate();
			}
		}
		
		/// <summary>
		/// The constructor is internal, so only code in this assembly can create sinks. Every field
		/// starts null or zero until the provider sets the cookie and one delegate after Advise.
		/// </summary>
		internal _ISelectionAPIEvents_SinkHelper() {
			this.m_dwCookie = 0;
			this.m_ChangedValuesDelegate = null;
			this.m_ChangedSelectionsDelegate = null;
			this.m_RemovedValuesDelegate = null;
			this.m_RemovedSelectionsDelegate = null;
			this.m_ClearedAllValuesDelegate = null;
			this.m_ClearedAllSelectionsDelegate = null;
		}
	}
	
	[ComVisible(false)]
	public delegate void _ISelectionAPIEvents_ChangedValuesEventHandler();
	
	[ComVisible(false)]
	public delegate void _ISelectionAPIEvents_ChangedSelectionsEventHandler();
	
	/// <summary>
	/// The two delegates with a parameter mirror RemovedValues and RemovedSelections and keep the
	/// VARIANT marshalling on the argument.
	/// </summary>
	[ComVisible(false)]
	public delegate void _ISelectionAPIEvents_RemovedValuesEventHandler([MarshalAs(UnmanagedType.Struct)] object varOut);
	
	[ComVisible(false)]
	public delegate void _ISelectionAPIEvents_RemovedSelectionsEventHandler([MarshalAs(UnmanagedType.Struct)] object varOut);
	
	[ComVisible(false)]
	public delegate void _ISelectionAPIEvents_ClearedAllValuesEventHandler();
	
	[ComVisible(false)]
	public delegate void _ISelectionAPIEvents_ClearedAllSelectionsEventHandler();
}
