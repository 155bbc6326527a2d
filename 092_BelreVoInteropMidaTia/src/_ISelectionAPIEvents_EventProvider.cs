/*
 * Turns .NET event subscriptions into COM connection-point advises so that managed handlers
 * receive the selection object's callbacks. Each add method creates its own sink, advises it, and
 * stores it with its cookie and one delegate in a list shared by all six events. Each remove
 * method unadvises the first sink that holds an equal delegate. When the last sink of any kind
 * goes, the connection point is released and both fields are reset to null, so the next add runs
 * Init again. Every add and remove locks on the provider instance.
 */
namespace BelreVo.Interop.MidaTia {
	using System;
	using System.Collections;
	using System.Runtime.InteropServices;
	using System.Runtime.InteropServices.ComTypes;
	using BelreVo.Interop.MidaTia;
	
	
	/// <summary>
	///Simple class exposing events implemented thru connection points
	/// </summary>
	internal sealed partial class _ISelectionAPIEvents_EventProvider : _ISelectionAPIEvents_Event, IDisposable {
		
		/// <summary>
		/// Held weakly so the provider does not keep the COM container alive; Init reads its
		/// Target, so the container must still be reachable at the first add.
		/// </summary>
		private WeakReference m_wkConnectionPointContainer;
		
		/// <summary>
		/// Holds one entry per advised sink regardless of event kind; it is null until Init runs
		/// and again after the last sink is removed.
		/// </summary>
		private ArrayList m_aEventSinkHelpers;
		
		/// <summary>
		/// Null means not yet connected or fully released, and the add methods test it to decide
		/// whether to call Init.
		/// </summary>
		private IConnectionPoint m_ConnectionPoint;
		
		private void Init() {
			IConnectionPoint tmpConnectionPoint;
			// Builds the interface ID from a fixed byte array and asks the container for the
			// matching connection point. If FindConnectionPoint throws, neither field changes and
			// the next add tries again.
			Guid tmpIID = new Guid(new byte[] {81, 220, 142, 255, 64, 67, 50, 64, 171, 131, 164, 154, 93, 27, 71, 212});
			((IConnectionPointContainer)(this.m_wkConnectionPointContainer.Target)).FindConnectionPoint(ref tmpIID, out tmpConnectionPoint);
			this.m_ConnectionPoint = ((IConnectionPoint)(tmpConnectionPoint));
			// A new list is created each time Init runs, which happens only at the start or after
			// a full release, so no old sinks carry over.
			this.m_aEventSinkHelpers = new ArrayList();
		}
		
		public void add_ChangedValues(_ISelectionAPIEvents_ChangedValuesEventHandler a) {
			_ISelectionAPIEvents_SinkHelper tmpSink;
			int tmpCookie;
			// The lock keeps lazy initialisation, Advise and the list append together, so two
			// threads cannot both run Init or interleave with a remove.
			lock(this) {
				if ((this.m_ConnectionPoint == null)) {
					this.Init();
				}
				tmpSink = new _ISelectionAPIEvents_SinkHelper();
				tmpCookie = 0;
				// Advise runs before the sink is stored, so if it throws the list is unchanged.
				// The cookie it returns is kept on the sink because Unadvise needs it later.
				this.m_ConnectionPoint.Advise(tmpSink, out tmpCookie);
				tmpSink.m_dwCookie = tmpCookie;
				// The delegate is assigned after Advise, so a ChangedValues call arriving in
				// between finds a null field and the sink ignores it.
				tmpSink.m_ChangedValuesDelegate = a;
				this.m_aEventSinkHelpers.Add(tmpSink);
			}
		}
		
		public void remove_ChangedValues(_ISelectionAPIEvents_ChangedValuesEventHandler a) {
			lock(this) {
				if ((this.m_aEventSinkHelpers != null)) {
					// The count is taken before any removal and covers sinks of all six kinds. For
					// example, with one ChangedValues sink and one RemovedValues sink it is 2, so
					// removing either one keeps the connection open.
					int tmpCount = this.m_aEventSinkHelpers.Count;
					int tmpIndex = 0;
					if ((0 < tmpCount)) {
						do {
							_ISelectionAPIEvents_SinkHelper tmpSink = ((_ISelectionAPIEvents_SinkHelper)(this.m_aEventSinkHelpers[tmpIndex]));
							// Delegate equality compares target and method, so only the first sink
							// holding an equal handler is removed. A handler added twice needs two
							// removes, and an unknown handler changes nothing.
							if (((tmpSink.m_ChangedValuesDelegate != null) 
										&& tmpSink.m_ChangedValuesDelegate.Equals(a))) {
								this.m_aEventSinkHelpers.RemoveAt(tmpIndex);
								this.m_ConnectionPoint.Unadvise(tmpSink.m_dwCookie);
								// A count above one means other sinks remain. With exactly one,
								// the connection point is released and the fields are nulled, so
								// the next add reconnects.
								if ((1 < tmpCount)) {
									break;
								}
								Marshal.ReleaseComObject(this.m_ConnectionPoint);
								this.m_ConnectionPoint = null;
								this.m_aEventSinkHelpers = null;
								break;
							}
							// The scan stops at the first match, so the index shift caused by
							// RemoveAt never affects it.
							tmpIndex = (tmpIndex + 1);
						}
						while ((tmpIndex < tmpCount));
					}
				}
			}
		}
		
		/// <summary>
		/// Follows the same advise pattern as add_ChangedValues but stores the handler in the
		/// ChangedSelections field.
		/// </summary>
		public void add_ChangedSelections(_ISelectionAPIEvents_ChangedSelectionsEventHandler a) {
			_ISelectionAPIEvents_SinkHelper tmpSink;
			int tmpCookie;
			lock(this) {
				if ((this.m_ConnectionPoint == null)) {
					this.Init();
				}
				tmpSink = new _ISelectionAPIEvents_SinkHelper();
				tmpCookie = 0;
				this.m_ConnectionPoint.Advise(tmpSink, out tmpCookie);
				tmpSink.m_dwCookie = tmpCookie;
				tmpSink.m_ChangedSelectionsDelegate = a;
				this.m_aEventSinkHelpers.Add(tmpSink);
			}
		}
		
		/// <summary>
		/// Matches only sinks whose ChangedSelections delegate is set, so a sink created for
		/// another event is never removed here even though it shares the list.
		/// </summary>
		public void remove_ChangedSelections(_ISelectionAPIEvents_ChangedSelectionsEventHandler a) {
			lock(this) {
				if ((this.m_aEventSinkHelpers != null)) {
					int tmpCount = this.m_aEventSinkHelpers.Count;
					int tmpIndex = 0;
					if ((0 < tmpCount)) {
						do {
							_ISelectionAPIEvents_SinkHelper tmpSink = ((_ISelectionAPIEvents_SinkHelper)(this.m_aEventSinkHelpers[tmpIndex]));
							if (((tmpSink.m_ChangedSelectionsDelegate != null) 
										&& tmpSink.m_ChangedSelectionsDelegate.Equals(a))) {
								this.m_aEventSinkHelpers.RemoveAt(tmpIndex);
								this.m_ConnectionPoint.Unadvise(tmpSink.m_dwCookie);
								if ((1 < tmpCount)) {
									break;
								}
								Marshal.ReleaseComObject(this.m_ConnectionPoint);
								this.m_ConnectionPoint = null;
								this.m_aEventSinkHelpers = null;
								break;
							}
							tmpIndex = (tmpIndex + 1);
						}
						while ((tmpIndex < tmpCount));
					}
				}
			}
		}
		
		/// <summary>
		/// The handler stored here later receives the VARIANT argument that the COM object passes
		/// with RemovedValues.
		/// </summary>
		public void add_RemovedValues(_ISelectionAPIEvents_RemovedValuesEventHandler a) {
			_ISelectionAPIEvents_SinkHelper tmpSink;
			int tmpCookie;
			lock(this) {
				if ((this.m_ConnectionPoint == null)) {
					this.Init();
				}
				tmpSink = new _ISelectionAPIEvents_SinkHelper();
				tmpCookie = 0;
				this.m_ConnectionPoint.Advise(tmpSink, out tmpCookie);
				tmpSink.m_dwCookie = tmpCookie;
				tmpSink.m_RemovedValuesDelegate = a;
				this.m_aEventSinkHelpers.Add(tmpSink);
			}
		}
		
		public void remove_RemovedValues(_ISelectionAPIEvents_RemovedValuesEventHandler a) {
			lock(this) {
				if ((this.m_aEventSinkHelpers != null)) {
					int tmpCount = this.m_aEventSinkHelpers.Count;
					int tmpIndex = 0;
					if ((0 < tmpCount)) {
						do {
							_ISelectionAPIEvents_SinkHelper tmpSink = ((_ISelectionAPIEvents_SinkHelper)(this.m_aEventSinkHelpers[tmpIndex]));
							if (((tmpSink.m_RemovedValuesDelegate != null) 
										&& tmpSink.m_RemovedValuesDelegate.Equals(a))) {
								this.m_aEventSinkHelpers.RemoveAt(tmpIndex);
								this.m_ConnectionPoint.Unadvise(tmpSink.m_dwCookie);
								if ((1 < tmpCount)) {
									break;
								}
								Marshal.ReleaseComObject(this.m_ConnectionPoint);
								this.m_ConnectionPoint = null;
								this.m_aEventSinkHelpers = null;
								break;
							}
							tmpIndex = (tmpIndex + 1);
						}
						while ((tmpIndex < tmpCount));
					}
				}
			}
		}
		
		/// <summary>
		/// Each RemovedSelections subscription is a separate advise with its own cookie.
		/// </summary>
		public void add_RemovedSelections(_ISelectionAPIEvents_RemovedSelectionsEventHandler a) {
			_ISelectionAPIEvents_SinkHelper tmpSink;
			int tmpCookie;
			lock(this) {
				if ((this.m_ConnectionPoint == null)) {
					this.Init();
				}
				tmpSink = new _ISelectionAPIEvents_SinkHelper();
				tmpCookie = 0;
				this.m_ConnectionPoint.Advise(tmpSink, out tmpCookie);
				tmpSink.m_dwCookie = tmpCookie;
				tmpSink.m_RemovedSelectionsDelegate = a;
				this.m_aEventSinkHelpers.Add(tmpSink);
			}
		}
		
		public void remove_RemovedSelections(_ISelectionAPIEvents_RemovedSelectionsEventHandler a) {
			lock(this) {
				if ((this.m_aEventSinkHelpers != null)) {
					int tmpCount = this.m_aEventSinkHelpers.Count;
					int tmpIndex = 0;
					if ((0 < tmpCount)) {
						do {
							_ISelectionAPIEvents_SinkHelper tmpSink = ((_ISelectionAPIEvents_SinkHelper)(this.m_aEventSinkHelpers[tmpIndex]));
							if (((tmpSink.m_RemovedSelectionsDelegate != null) 
										&& tmpSink.m_RemovedSelectionsDelegate.Equals(a))) {
								this.m_aEventSinkHelpers.RemoveAt(tmpIndex);
								this.m_ConnectionPoint.Unadvise(tmpSink.m_dwCookie);
								if ((1 < tmpCount)) {
									break;
								}
								Marshal.ReleaseComObject(this.m_ConnectionPoint);
								this.m_ConnectionPoint = null;
								this.m_aEventSinkHelpers = null;
								break;
							}
							tmpIndex = (tmpIndex + 1);
						}
						while ((tmpIndex < tmpCount));
					}
				}
			}
		}
		
		public void add_ClearedAllValues(_ISelectionAPIEvents_ClearedAllValuesEventHandler a) {
			_ISelectionAPIEvents_SinkHelper tmpSink;
			int tmpCookie;
			lock(this) {
				if ((this.m_ConnectionPoint == null)) {
					this.Init();
				}
				tmpSink = new _ISelectionAPIEvents_SinkHelper();
				tmpCookie = 0;
				this.m_ConnectionPoint.Advise(tmpSink, out tmpCookie);
				tmpSink.m_dwCookie = tmpCookie;
				tmpSink.m_ClearedAllValuesDelegate = a;
				this.m_aEventSinkHelpers.Add(tmpSink);
			}
		}
		
		public void remove_ClearedAllValues(_ISelectionAPIEvents_ClearedAllValuesEventHandler a) {
			lock(this) {
				if ((this.m_aEventSinkHelpers != null)) {
					int tmpCount = this.m_aEventSinkHelpers.Count;
					int tmpIndex = 0;
					if ((0 < tmpCount)) {
						do {
							_ISelectionAPIEvents_SinkHelper tmpSink = ((_ISelectionAPIEvents_SinkHelper)(this.m_aEventSinkHelpers[tmpIndex]));
							if (((tmpSink.m_ClearedAllValuesDelegate != null) 
										&& tmpSink.m_ClearedAllValuesDelegate.Equals(a))) {
								this.m_aEventSinkHelpers.RemoveAt(tmpIndex);
								this.m_ConnectionPoint.Unadvise(tmpSink.m_dwCookie);
								if ((1 < tmpCount)) {
									break;
								}
								Marshal.ReleaseComObject(this.m_ConnectionPoint);
								this.m_ConnectionPoint = null;
								this.m_aEventSinkHelpers = null;
								break;
							}
							tmpIndex = (tmpIndex + 1);
						}
						while ((tmpIndex < tmpCount));
					}
				}
			}
		}
		
		/// <summary>
		/// This is the last of the six add/remove pairs, and all of them share one connection point
		/// and one list.
		/// </summary>
		public void add_ClearedAllSelections(_ISelectionAPIEvents_ClearedAllSelectionsEventHandler a) {
			_ISelectionAPIEvents_SinkHelper tmpSink;
			int tmpCookie;
			lock(this) {
				if ((this.m_ConnectionPoint == null)) {
					this.Init();
				}
				tmpSink = new _ISelectionAPIEvents_SinkHelper();
				tmpCookie = 0;
				this.m_ConnectionPoint.Advise(tmpSink, out tmpCookie);
				tmpSink.m_dwCookie = tmpCookie;
				tmpSink.m_ClearedAllSelectionsDelegate = a;
				this.m_aEventSinkHelpers.Add(tmpSink);
			}
		}
		
		public void remove_ClearedAllSelections(_ISelectionAPIEvents_ClearedAllSelectionsEventHandler a) {
			lock(this) {
				if ((this.m_aEventSinkHelpers != null)) {
					int tmpCount = this.m_aEventSinkHelpers.Count;
					int tmpIndex = 0;
					if ((0 < tmpCount)) {
						do {
							_ISelectionAPIEvents_SinkHelper tmpSink = ((_ISelectionAPIEvents_SinkHelper)(this.m_aEventSinkHelpers[tmpIndex]));
							if (((tmpSink.m_ClearedAllSelectionsDelegate != null) 
										&& tmpSink.m_ClearedAllSelectionsDelegate.Equals(a))) {
								this.m_aEventSinkHelpers.RemoveAt(tmpIndex);
								this.m_ConnectionPoint.Unadvise(tmpSink.m_dwCookie);
								if ((1 < tmpCount)) {
									break;
								}
								Marshal.ReleaseComObject(this.m_ConnectionPoint);
								this.m_ConnectionPoint = null;
								this.m_aEventSinkHelpers = null;
								break;
							}
							tmpIndex = (tmpIndex + 1);
						}
						while ((tmpIndex < tmpCount));
					}
				}
			}
		}
		
		/// <summary>
		/// The cast throws if the object is not an IConnectionPointContainer. No connection is made
		/// until the first handler is added.
		/// </summary>
		public _ISelectionAPIEvents_EventProvider(object container) {
			this.m_wkConnectionPointContainer = new WeakReference(((IConnectionPointContainer)(container)));
		}
		
		/// <summary>
		/// Runs the class's Finalize cleanup immediately, then tells the garbage collector not to
		/// call it again for this instance.
		/// </summary>
		public void Dispose() {
			this.Finalize();
			GC.SuppressFinalize(this);
		}
	}
}
