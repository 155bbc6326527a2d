/*
 * Connects COM connection-point events from a container object to .NET delegates. On the first
 * subscription the provider finds one connection point on the container. Each add then creates a
 * new sink helper, advises it on that point, and stores one delegate plus the cookie that Advise
 * returned. When the COM source raises an event it calls the sink's matching method, and the sink
 * forwards the call to its delegate if one is set. Remove detaches the first matching sink, and
 * removing the last sink releases the connection point; Dispose and the finalizer detach and
 * release whatever is left.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Windows.Forms;
using System.Runtime.CompilerServices;

namespace BelreVo.Interop.LorraNex
{
	/// <summary>
	/// Receives calls from the COM source. The provider sets exactly one delegate field on each
	/// instance, so calls for the other events reach null fields and do nothing.
	/// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	[TypeLibType(TypeLibTypeFlags.FHidden)]
	public sealed class _DLorraNexEvents_SinkHelper : _DLorraNexEvents
	{
		/// <summary>
		/// The delegate fields are public so the provider can fill them in after Advise; a null
		/// field makes the matching event method a no-op.
		/// </summary>
		public _DLorraNexEvents_IdentifierChangedEventHandler m_IdentifierChangedDelegate;

		public _DLorraNexEvents_ClearedWidgetEventHandler m_ClearedWidgetDelegate;

		public _DLorraNexEvents_ValidateIdentEventHandler m_ValidateIdentDelegate;

		public _DLorraNexEvents_LookupBtnPressedEventHandler m_LookupBtnPressedDelegate;

		public _DLorraNexEvents_UseMultipleIdsChangedEventHandler m_UseMultipleIdsChangedDelegate;

		public _DLorraNexEvents_ApiThreadStartEventHandler m_ApiThreadStartDelegate;

		public _DLorraNexEvents_ApiThreadReturnEventHandler m_ApiThreadReturnDelegate;

		/// <summary>
		/// Unadvise needs this exact value to detach this one sink; it stays 0 until the provider
		/// copies in the result of Advise.
		/// </summary>
		public int m_dwCookie;

		/// <summary>
		/// The array from the COM caller is passed to the handler unchanged.
		/// </summary>
		public void IdentifierChanged(Array a0)
		{
			if ((object)m_IdentifierChangedDelegate != null)
			{
				m_IdentifierChangedDelegate(a0);
			}
		}

		public void ClearedWidget()
		{
			if ((object)m_ClearedWidgetDelegate != null)
			{
				m_ClearedWidgetDelegate();
			}
		}

		/// <summary>
		/// a1 is by-ref, so a value the handler writes goes back to the COM caller; with no
		/// handler, a1 comes back as it was passed in.
		/// </summary>
		public void ValidateIdent(string a0, ref object a1)
		{
			if ((object)m_ValidateIdentDelegate != null)
			{
				m_ValidateIdentDelegate(a0, ref a1);
			}
		}

		/// <summary>
		/// a0 is by-ref like ValidateIdent's second argument, so a handler can hand a result back
		/// to the caller.
		/// </summary>
		public void LookupBtnPressed(ref object a0)
		{
			if (m_LookupBtnPressedDelegate != null)
			{
				m_LookupBtnPressedDelegate(ref a0);
			}
		}

		/// <summary>
		/// The byte from the COM caller is forwarded as-is and is not converted to bool.
		/// </summary>
		public void UseMultipleIdsChanged(byte a0)
		{
			if ((object)m_UseMultipleIdsChangedDelegate != null)
			{
				m_UseMultipleIdsChangedDelegate(a0);
			}
		}

		public void ApiThreadStart(string a0)
		{
			if ((object)m_ApiThreadStartDelegate != null)
			{
				m_ApiThreadStartDelegate(a0);
			}
		}

		public void ApiThreadReturn(string a0)
		{
			if ((object)m_ApiThreadReturnDelegate != null)
			{
				m_ApiThreadReturnDelegate(a0);
			}
		}

		/// <summary>
		/// Internal, so only this assembly creates sinks, and in the shown code only the provider's
		/// add accessors do.
		/// </summary>
		internal _DLorraNexEvents_SinkHelper()
		{
			m_dwCookie = 0;
			m_IdentifierChangedDelegate = null;
			m_ClearedWidgetDelegate = null;
			m_ValidateIdentDelegate = null;
			m_LookupBtnPressedDelegate = null;
			m_UseMultipleIdsChangedDelegate = null;
			m_ApiThreadStartDelegate = null;
			m_ApiThreadReturnDelegate = null;
		}
	}

	internal sealed class _DLorraNexEvents_EventProvider : _DLorraNexEvents_Event, IDisposable
	{
		/// <summary>
		/// Held weakly so this provider alone does not keep the container alive; Init reads Target
		/// each time a connection is made.
		/// </summary>
		private WeakReference m_wkConnectionPointContainer;

		/// <summary>
		/// One entry per successful add. It is null before Init and becomes null again after the
		/// last removal or UnadviseAll.
		/// </summary>
		private System.Collections.ArrayList m_aEventSinkHelpers;

		/// <summary>
		/// Null means not connected, and each add accessor tests this to decide whether to call
		/// Init.
		/// </summary>
		private IConnectionPoint m_ConnectionPoint;

		/// <summary>
		/// Asks the container for the connection point of the event interface named by the 16-byte
		/// ID, then starts a fresh empty sink list.
		/// </summary>
		private void Init()
		{
			IConnectionPoint connectionPoint = default(IConnectionPoint);
			Guid guid = new Guid(new byte[16]
				{
					202,
					165,
					117,
					18,
					65,
					23,
					212,
					75,
					170,
					113,
					230,
					37,
					148,
					209,
					175,
					252
				});
			((IConnectionPointContainer)m_wkConnectionPointContainer.Target).FindConnectionPoint(ref guid, out connectionPoint);
			m_ConnectionPoint = (IConnectionPoint)connectionPoint;
			m_aEventSinkHelpers = new System.Collections.ArrayList();
		}

		/// <summary>
		/// All seven events use this add/remove pattern and differ only in which delegate field of
		/// the sink they set and compare.
		/// </summary>
		public event _DLorraNexEvents_IdentifierChangedEventHandler IdentifierChanged
		{
			add
			{
				// lock(this) makes add, remove and Dispose run one at a time, so the connection
				// point and the list always change together.
				lock (this)
				{
					if (m_ConnectionPoint == null)
					{
						Init();
					}
					_DLorraNexEvents_SinkHelper sinkHelper = new _DLorraNexEvents_SinkHelper();
					int dwCookie = 0;
					// If Advise throws, the sink never enters the list. Until the next lines run,
					// the sink is registered with a null delegate, so any event in that gap is
					// ignored.
					m_ConnectionPoint.Advise(sinkHelper, out dwCookie);
					sinkHelper.m_dwCookie = dwCookie;
					sinkHelper.m_IdentifierChangedDelegate = value;
					// Adding the same handler twice makes two sinks and two advisements, so it
					// runs twice per event and needs two removes.
					m_aEventSinkHelpers.Add(sinkHelper);
				}
			}
			remove
			{
				lock (this)
				{
					// Removing a handler when nothing is subscribed, or one that was never added,
					// falls through and does nothing.
					if (m_aEventSinkHelpers != null)
					{
						// count is read before RemoveAt, but the loop breaks right after removing,
						// so the old count is never used as an index.
						int count = m_aEventSinkHelpers.Count;
						int index = 0;
						if (0 < count)
						{
							do
							{
								_DLorraNexEvents_SinkHelper sinkHelper = (_DLorraNexEvents_SinkHelper)m_aEventSinkHelpers[index];
								// Delegate Equals compares target and method, so a new delegate
								// over the same instance method matches. Only the first match is
								// removed.
								if ((object)sinkHelper.m_IdentifierChangedDelegate != null && sinkHelper.m_IdentifierChangedDelegate.Equals(value))
								{
									m_aEventSinkHelpers.RemoveAt(index);
									m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
									// count is the size before removal. For example, count 1 means
									// the list is now empty, so the point is released and the list
									// set to null, and the next add runs Init again; with count 3
									// the connection stays.
									if (count <= 1)
									{
										Marshal.ReleaseComObject(m_ConnectionPoint);
										m_ConnectionPoint = null;
										m_aEventSinkHelpers = null;
									}
									break;
								}
								index++;
							}
							while (index < count);
						}
					}
				}
			}
		}

		/// <summary>
		/// Same pattern, matching on m_ClearedWidgetDelegate.
		/// </summary>
		public event _DLorraNexEvents_ClearedWidgetEventHandler ClearedWidget
		{
			add
			{
				lock (this)
				{
					if (m_ConnectionPoint == null)
					{
						Init();
					}
					_DLorraNexEvents_SinkHelper sinkHelper = new _DLorraNexEvents_SinkHelper();
					int dwCookie = 0;
					m_ConnectionPoint.Advise(sinkHelper, out dwCookie);
					sinkHelper.m_dwCookie = dwCookie;
					sinkHelper.m_ClearedWidgetDelegate = value;
					m_aEventSinkHelpers.Add(sinkHelper);
				}
			}
			remove
			{
				lock (this)
				{
					if (m_aEventSinkHelpers != null)
					{
						int count = m_aEventSinkHelpers.Count;
						int index = 0;
						if (0 < count)
						{
							do
							{
								_DLorraNexEvents_SinkHelper sinkHelper = (_DLorraNexEvents_SinkHelper)m_aEventSinkHelpers[index];
								if ((object)sinkHelper.m_ClearedWidgetDelegate != null && sinkHelper.m_ClearedWidgetDelegate.Equals(value))
								{
									m_aEventSinkHelpers.RemoveAt(index);
									m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
									if (count <= 1)
									{
										Marshal.ReleaseComObject(m_ConnectionPoint);
										m_ConnectionPoint = null;
										m_aEventSinkHelpers = null;
									}
									break;
								}
								index++;
							}
							while (index < count);
						}
					}
				}
			}
		}

		/// <summary>
		/// Same pattern. Each handler gets its own sink, so each one sees the ref argument as its
		/// own sink received it.
		/// </summary>
		public event _DLorraNexEvents_ValidateIdentEventHandler ValidateIdent
		{
			add
			{
				lock (this)
				{
					if (m_ConnectionPoint == null)
					{
						Init();
					}
					_DLorraNexEvents_SinkHelper sinkHelper = new _DLorraNexEvents_SinkHelper();
					int dwCookie = 0;
					m_ConnectionPoint.Advise(sinkHelper, out dwCookie);
					sinkHelper.m_dwCookie = dwCookie;
					sinkHelper.m_ValidateIdentDelegate = value;
					m_aEventSinkHelpers.Add(sinkHelper);
				}
			}
			remove
			{
				lock (this)
				{
					if (m_aEventSinkHelpers != null)
					{
						int count = m_aEventSinkHelpers.Count;
						int index = 0;
						if (0 < count)
						{
							do
							{
								_DLorraNexEvents_SinkHelper sinkHelper = (_DLorraNexEvents_SinkHelper)m_aEventSinkHelpers[index];
								if ((object)sinkHelper.m_ValidateIdentDelegate != null && sinkHelper.m_ValidateIdentDelegate.Equals(value))
								{
									m_aEventSinkHelpers.RemoveAt(index);
									m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
									if (count <= 1)
									{
										Marshal.ReleaseComObject(m_ConnectionPoint);
										m_ConnectionPoint = null;
										m_aEventSinkHelpers = null;
									}
									break;
								}
								index++;
							}
							while (index < count);
						}
					}
				}
			}
		}

		/// <summary>
		/// Same pattern, matching on m_LookupBtnPressedDelegate.
		/// </summary>
		public event _DLorraNexEvents_LookupBtnPressedEventHandler LookupBtnPressed
		{
			add
			{
				lock (this)
				{
					if (m_ConnectionPoint == null)
					{
						Init();
					}
					_DLorraNexEvents_SinkHelper sinkHelper = new _DLorraNexEvents_SinkHelper();
					int dwCookie = 0;
					m_ConnectionPoint.Advise(sinkHelper, out dwCookie);
					sinkHelper.m_dwCookie = dwCookie;
					sinkHelper.m_LookupBtnPressedDelegate = value;
					m_aEventSinkHelpers.Add(sinkHelper);
				}
			}
			remove
			{
				lock (this)
				{
					if (m_aEventSinkHelpers != null)
					{
						int count = m_aEventSinkHelpers.Count;
						int index = 0;
						if (0 < count)
						{
							do
							{
								_DLorraNexEvents_SinkHelper sinkHelper = (_DLorraNexEvents_SinkHelper)m_aEventSinkHelpers[index];
								if ((object)sinkHelper.m_LookupBtnPressedDelegate != null && sinkHelper.m_LookupBtnPressedDelegate.Equals(value))
								{
									m_aEventSinkHelpers.RemoveAt(index);
									m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
									if (count <= 1)
									{
										Marshal.ReleaseComObject(m_ConnectionPoint);
										m_ConnectionPoint = null;
										m_aEventSinkHelpers = null;
									}
									break;
								}
								index++;
							}
							while (index < count);
						}
					}
				}
			}
		}

		/// <summary>
		/// Same pattern, matching on m_UseMultipleIdsChangedDelegate.
		/// </summary>
		public event _DLorraNexEvents_UseMultipleIdsChangedEventHandler UseMultipleIdsChanged
		{
			add
			{
				lock (this)
				{
					if (m_ConnectionPoint == null)
					{
						Init();
					}
					_DLorraNexEvents_SinkHelper sinkHelper = new _DLorraNexEvents_SinkHelper();
					int dwCookie = 0;
					m_ConnectionPoint.Advise(sinkHelper, out dwCookie);
					sinkHelper.m_dwCookie = dwCookie;
					sinkHelper.m_UseMultipleIdsChangedDelegate = value;
					m_aEventSinkHelpers.Add(sinkHelper);
				}
			}
			remove
			{
				lock (this)
				{
					if (m_aEventSinkHelpers != null)
					{
						int count = m_aEventSinkHelpers.Count;
						int index = 0;
						if (0 < count)
						{
							do
							{
								_DLorraNexEvents_SinkHelper sinkHelper = (_DLorraNexEvents_SinkHelper)m_aEventSinkHelpers[index];
								if ((object)sinkHelper.m_UseMultipleIdsChangedDelegate != null && sinkHelper.m_UseMultipleIdsChangedDelegate.Equals(value))
								{
									m_aEventSinkHelpers.RemoveAt(index);
									m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
									if (count <= 1)
									{
										Marshal.ReleaseComObject(m_ConnectionPoint);
										m_ConnectionPoint = null;
										m_aEventSinkHelpers = null;
									}
									break;
								}
								index++;
							}
							while (index < count);
						}
					}
				}
			}
		}

		/// <summary>
		/// Same pattern, matching on m_ApiThreadStartDelegate.
		/// </summary>
		public event _DLorraNexEvents_ApiThreadStartEventHandler ApiThreadStart
		{
			add
			{
				lock (this)
				{
					if (m_ConnectionPoint == null)
					{
						Init();
					}
					_DLorraNexEvents_SinkHelper sinkHelper = new _DLorraNexEvents_SinkHelper();
					int dwCookie = 0;
					m_ConnectionPoint.Advise(sinkHelper, out dwCookie);
					sinkHelper.m_dwCookie = dwCookie;
					sinkHelper.m_ApiThreadStartDelegate = value;
					m_aEventSinkHelpers.Add(sinkHelper);
				}
			}
			remove
			{
				lock (this)
				{
					if (m_aEventSinkHelpers != null)
					{
						int count = m_aEventSinkHelpers.Count;
						int index = 0;
						if (0 < count)
						{
							do
							{
								_DLorraNexEvents_SinkHelper sinkHelper = (_DLorraNexEvents_SinkHelper)m_aEventSinkHelpers[index];
								if ((object)sinkHelper.m_ApiThreadStartDelegate != null && sinkHelper.m_ApiThreadStartDelegate.Equals(value))
								{
									m_aEventSinkHelpers.RemoveAt(index);
									m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
									if (count <= 1)
									{
										Marshal.ReleaseComObject(m_ConnectionPoint);
										m_ConnectionPoint = null;
										m_aEventSinkHelpers = null;
									}
									break;
								}
								index++;
							}
							while (index < count);
						}
					}
				}
			}
		}

		/// <summary>
		/// Same pattern, matching on m_ApiThreadReturnDelegate.
		/// </summary>
		public event _DLorraNexEvents_ApiThreadReturnEventHandler ApiThreadReturn
		{
			add
			{
				lock (this)
				{
					if (m_ConnectionPoint == null)
					{
						Init();
					}
					_DLorraNexEvents_SinkHelper sinkHelper = new _DLorraNexEvents_SinkHelper();
					int dwCookie = 0;
					m_ConnectionPoint.Advise(sinkHelper, out dwCookie);
					sinkHelper.m_dwCookie = dwCookie;
					sinkHelper.m_ApiThreadReturnDelegate = value;
					m_aEventSinkHelpers.Add(sinkHelper);
				}
			}
			remove
			{
				lock (this)
				{
					if (m_aEventSinkHelpers != null)
					{
						int count = m_aEventSinkHelpers.Count;
						int index = 0;
						if (0 < count)
						{
							do
							{
								_DLorraNexEvents_SinkHelper sinkHelper = (_DLorraNexEvents_SinkHelper)m_aEventSinkHelpers[index];
								if ((object)sinkHelper.m_ApiThreadReturnDelegate != null && sinkHelper.m_ApiThreadReturnDelegate.Equals(value))
								{
									m_aEventSinkHelpers.RemoveAt(index);
									m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
									if (count <= 1)
									{
										Marshal.ReleaseComObject(m_ConnectionPoint);
										m_ConnectionPoint = null;
										m_aEventSinkHelpers = null;
									}
									break;
								}
								index++;
							}
							while (index < count);
						}
					}
				}
			}
		}

		public _DLorraNexEvents_EventProvider(object container)
		{
			// The cast throws at once if container is not an IConnectionPointContainer. No
			// connection is made until the first handler is added.
			m_wkConnectionPointContainer = new WeakReference((IConnectionPointContainer)container, false);
		}

		/// <summary>
		/// Runs only when Dispose was not called, because Dispose suppresses finalization.
		/// </summary>
		~_DLorraNexEvents_EventProvider()
		{
			if (m_ConnectionPoint != null)
			{
				try
				{
					// Exceptions from unadvising are discarded so the release below still happens
					// and nothing is thrown from the finalizer.
					UnadviseAll();
				}
				catch (Exception)
				{
				}
				Marshal.ReleaseComObject(m_ConnectionPoint);
			}
		}

		/// <summary>
		/// Detaches every sink still registered on the connection point and clears the list.
		/// </summary>
		private void UnadviseAll()
		{
			if (m_aEventSinkHelpers != null)
			{
				foreach (_DLorraNexEvents_SinkHelper sinkHelper in m_aEventSinkHelpers)
				{
					// Each sink is detached by its own cookie.
					m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
				}
				m_aEventSinkHelpers = null;
			}
		}

		/// <summary>
		/// Calling it again does nothing because the connection point is already null. Adding a
		/// handler afterwards goes through Init and reconnects.
		/// </summary>
		public void Dispose()
		{
			lock (this)
			{
				if (m_ConnectionPoint != null)
				{
					UnadviseAll();
					Marshal.ReleaseComObject(m_ConnectionPoint);
					m_ConnectionPoint = null;
				}
			}
			// Stops the finalizer from repeating the unadvise and release that were just done.
			GC.SuppressFinalize(this);
		}
	}
}
