/*
 * Adds COM event support to the MidaTia selection API. A hidden interface declares six .NET events
 * matching the source interface, the MidaTia coclass interface combines it with IMidaTia, and
 * MidaTiaClass exposes the same events as extern members. Subscriptions made through the event
 * interface are routed by its ComEventInterface attribute to _ISelectionAPIEvents_EventProvider,
 * whose explicit event implementations pass each handler to its add_ and remove_ methods. The
 * provider keeps m_ConnectionPoint and m_aEventSinkHelpers, which its teardown unadvises and
 * clears while holding a lock on itself.
 */
namespace BelreVo.Interop.MidaTia {
	using System.Runtime.InteropServices;
	
	
	/// <summary>
	/// Managed view of the _ISelectionAPIEvents source interface, connected through
	/// _ISelectionAPIEvents_EventProvider.
	/// </summary>
	[ComEventInterface(typeof(_ISelectionAPIEvents), typeof(_ISelectionAPIEvents_EventProvider))]
	[TypeLibType(TypeLibTypeFlags.FHidden)]
	[ComVisible(false)]
	public interface _ISelectionAPIEvents_Event {
		
		/// <summary>
		/// Each delegate type fixes the handler signature, and these six names must match the
		/// provider's explicit implementations one for one.
		/// </summary>
		event _ISelectionAPIEvents_ChangedValuesEventHandler ChangedValues;
		event _ISelectionAPIEvents_ChangedSelectionsEventHandler ChangedSelections;
		event _ISelectionAPIEvents_RemovedValuesEventHandler RemovedValues;
		event _ISelectionAPIEvents_RemovedSelectionsEventHandler RemovedSelections;
		event _ISelectionAPIEvents_ClearedAllValuesEventHandler ClearedAllValues;
		event _ISelectionAPIEvents_ClearedAllSelectionsEventHandler ClearedAllSelections;
	}
	
	/// <summary>
	/// Coclass interface of MidaTiaClass: the selection API with its events.
	/// </summary>
	[ComImport()]
	[Guid("EC2A37EE-B0A1-4E9A-85BF-25904334D669")]
	[CoClass(typeof(MidaTiaClass))]
	public interface MidaTia : IMidaTia, _ISelectionAPIEvents_Event {
	}
	
	/// <summary>
	/// The events of the source interface on the coclass, forwarded by the runtime like its
	/// methods.
	/// </summary>
	public partial class MidaTiaClass {
		
		/// <summary>
		/// Declared extern, so these accessors have no managed body and are supplied at run time.
		/// </summary>
		public virtual extern event _ISelectionAPIEvents_ChangedValuesEventHandler ChangedValues;
		public virtual extern event _ISelectionAPIEvents_ChangedSelectionsEventHandler ChangedSelections;
		public virtual extern event _ISelectionAPIEvents_RemovedValuesEventHandler RemovedValues;
		public virtual extern event _ISelectionAPIEvents_RemovedSelectionsEventHandler RemovedSelections;
		public virtual extern event _ISelectionAPIEvents_ClearedAllValuesEventHandler ClearedAllValues;
		public virtual extern event _ISelectionAPIEvents_ClearedAllSelectionsEventHandler ClearedAllSelections;
	}
	
	internal sealed partial class _ISelectionAPIEvents_EventProvider {
		
		/// <summary>
		/// This is an explicit implementation, reachable only through _ISelectionAPIEvents_Event,
		/// which is the interface the ComEventInterface attribute routes to this provider.
		/// </summary>
		event _ISelectionAPIEvents_ChangedValuesEventHandler _ISelectionAPIEvents_Event.ChangedValues {
			// The delegate is passed on unchanged, and any connection work happens in
			// add_ChangedValues.
			add { this.add_ChangedValues(value); }
			remove { this.remove_ChangedValues(value); }
		}
		
		event _ISelectionAPIEvents_ChangedSelectionsEventHandler _ISelectionAPIEvents_Event.ChangedSelections {
			add { this.add_ChangedSelections(value); }
			remove { this.remove_ChangedSelections(value); }
		}
		
		event _ISelectionAPIEvents_RemovedValuesEventHandler _ISelectionAPIEvents_Event.RemovedValues {
			add { this.add_RemovedValues(value); }
			remove { this.remove_RemovedValues(value); }
		}
		
		event _ISelectionAPIEvents_RemovedSelectionsEventHandler _ISelectionAPIEvents_Event.RemovedSelections {
			add { this.add_RemovedSelections(value); }
			remove { this.remove_RemovedSelections(value); }
		}
		
		event _ISelectionAPIEvents_ClearedAllValuesEventHandler _ISelectionAPIEvents_Event.ClearedAllValues {
			add { this.add_ClearedAllValues(value); }
			remove { this.remove_ClearedAllValues(value); }
		}
		
		event _ISelectionAPIEvents_ClearedAllSelectionsEventHandler _ISelectionAPIEvents_Event.ClearedAllSelections {
			add { this.add_ClearedAllSelections(value); }
			remove { this.remove_ClearedAllSelections(value); }
		}
		
		/// <summary>
		/// Teardown shared by Dispose: unadvises every sink still connected and releases the
		/// connection point.
		/// </summary>
		private void Finalize() {
			// Holding the lock on the provider serializes teardown with any other code that locks
			// on this same object.
			lock(this) {
				// The field is null after an earlier run (it is cleared below), so repeat calls
				// return here and do nothing.
				if ((this.m_ConnectionPoint == null)) {
					return;
				}
				// Each sink helper keeps the cookie that its advise returned, and unadvising by
				// that cookie disconnects that sink from the COM source.
				foreach (_ISelectionAPIEvents_SinkHelper tmpSink in this.m_aEventSinkHelpers) {
					this.m_ConnectionPoint.Unadvise(tmpSink.m_dwCookie);
				}
				// This drops the runtime wrapper's reference to the connection point. Nulling the
				// field afterwards makes the check above stop any later teardown.
				Marshal.ReleaseComObject(this.m_ConnectionPoint);
				this.m_ConnectionPoint = null;
				// The sink list is dropped together with the connection point, so the two fields
				// are null together.
				this.m_aEventSinkHelpers = null;
			}
		}
	}
}
