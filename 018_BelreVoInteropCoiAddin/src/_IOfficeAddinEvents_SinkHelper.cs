/*
 * Bridges COM connection-point events to .NET delegates. The event provider keeps only a weak
 * reference to the connection point container. On the first handler added, it looks up the
 * connection point and starts a list of sinks. Each added handler gets its own sink helper, which
 * is advised on the connection point with its cookie stored, and the sink forwards only the event
 * whose delegate was set. Removing a handler unadvises its sink, and removing the last one
 * releases the connection point so that a later add starts over.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.InteropServices.ComTypes;
using System.Collections;
using System.Reflection;
namespace BelreVo.Interop.CoiAddin
{
  /// <summary>
  /// Helper class.  A COM connection point sink that calls delegates when event methods are invoked
  /// <br /><br />Remember to call the <c>Unadvise</c> method, passing it the cookie value, when the 
  /// client no longer needs to receive event notifications.
  /// </summary>
  [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
  public sealed class _IOfficeAddinEvents_SinkHelper : _IOfficeAddinEvents
  {
    /// <summary>
    /// Cookie returned by Advise; remove passes it to Unadvise to detach exactly this sink.
    /// </summary>
    public int                                        m_dwCookie;
    /// <summary>
    /// Only one of the three delegate fields is set per sink, by the accessor that created it. The
    /// connection point still calls every event method on each sink, and methods whose delegate is
    /// null just return.
    /// </summary>
    public _IOfficeAddinEvents_OnCoiButtonClickedEventHandler m_OnCoiButtonClickedDelegate;
    public _IOfficeAddinEvents_OnRepurposedCommandEventHandler m_OnRepurposedCommandDelegate;
    public _IOfficeAddinEvents_OnWordCommandEventEventHandler m_OnWordCommandEventDelegate;
    internal _IOfficeAddinEvents_SinkHelper()
    {
      m_dwCookie                        = 0;
      m_OnCoiButtonClickedDelegate      = null;
      m_OnRepurposedCommandDelegate     = null;
      m_OnWordCommandEventDelegate      = null;
    }
    public void OnCoiButtonClicked(Object ribbonControl)
    {
      if (null != m_OnCoiButtonClickedDelegate)
      {
        m_OnCoiButtonClickedDelegate(ribbonControl);
      }
      return;
    }
    /// <summary>
    /// cancelDefault is passed by ref so that a value set by the handler travels back to the COM
    /// caller.
    /// </summary>
    public void OnRepurposedCommand(Object ribbonControl, ref Object cancelDefault)
    {
      if (null != m_OnRepurposedCommandDelegate)
      {
        m_OnRepurposedCommandDelegate(ribbonControl, ref cancelDefault);
      }
      return;
    }
    public void OnWordCommandEvent(BelreVo.Interop.CoiAddin.WordEventTrigger trigger)
    {
      if (null != m_OnWordCommandEventDelegate)
      {
        m_OnWordCommandEventDelegate(trigger);
      }
      return;
    }
  }
  internal sealed partial class _IOfficeAddinEvents_EventProvider : _IOfficeAddinEvents_Event, IDisposable
  {
    /// <summary>
    /// Weak, so the provider does not keep the container alive; it is read only in Init.
    /// </summary>
    private WeakReference           m_wkConnectionPointContainer;
    /// <summary>
    /// Sinks currently advised, in the order they were added; null before the first add and again
    /// after the last remove.
    /// </summary>
    private ArrayList               m_aEventSinkHelpers;
    private IConnectionPoint        m_ConnectionPoint;
    /// <summary>
    /// Runs under the lock from an add accessor whenever no connection point is held. After the
    /// list has been emptied, the next add looks the connection point up again and starts a fresh
    /// list.
    /// </summary>
    private void Init()
    {
      IConnectionPoint              pConnPt = null;
      Guid                          gEventGuid = new Guid(new byte[] { 167, 14, 53, 40, 147, 178, 96, 68, 158, 149, 54, 224, 199, 86, 81, 199 });
      ((IConnectionPointContainer)m_wkConnectionPointContainer.Target).FindConnectionPoint(ref gEventGuid, out pConnPt);
      m_ConnectionPoint = (IConnectionPoint)pConnPt;
      m_aEventSinkHelpers = new ArrayList();
    }
    public event _IOfficeAddinEvents_OnCoiButtonClickedEventHandler OnCoiButtonClicked
    {
      add
      {
        int                         dwCookie;
        _IOfficeAddinEvents_SinkHelper pSinkHelper;
        // Locking the provider keeps Init, Advise and the list update from interleaving with other
        // add or remove calls.
        lock(this)
        {
          if (null == m_ConnectionPoint)
          {
            Init();
          }
          // A new sink is made per add, so adding the same delegate twice advises two sinks: it
          // then runs twice per event and needs two removes.
          pSinkHelper = new _IOfficeAddinEvents_SinkHelper();
          // If Advise throws, the sink never reaches the list. An event arriving before the
          // delegate is assigned meets a null delegate and is ignored.
          m_ConnectionPoint.Advise(pSinkHelper, out dwCookie);
          pSinkHelper.m_dwCookie = dwCookie;
          pSinkHelper.m_OnCoiButtonClickedDelegate = value;
          m_aEventSinkHelpers.Add(pSinkHelper);
        }
      }
      remove
      {
        lock(this)
        {
          if (null != m_aEventSinkHelpers)
          {
            int                         dwEventSinkHelperCount = m_aEventSinkHelpers.Count;
            for (int i = 0; i < dwEventSinkHelperCount; i++)
            {
              _IOfficeAddinEvents_SinkHelper pSinkHelper = (_IOfficeAddinEvents_SinkHelper)m_aEventSinkHelpers[i];
              // Only sinks created for this event carry a non-null delegate in this field, so
              // sinks of the other events are skipped; delegate Equals compares target and method.
              if ((null != pSinkHelper.m_OnCoiButtonClickedDelegate) && pSinkHelper.m_OnCoiButtonClickedDelegate.Equals(value))
              {
                m_aEventSinkHelpers.RemoveAt(i);
                m_ConnectionPoint.Unadvise(pSinkHelper.m_dwCookie);
                // The count was read before RemoveAt, so 1 means the removed sink was the last
                // one. The connection point is then released and the list dropped, and the next
                // add calls Init.
                if (1 >= dwEventSinkHelperCount)
                {
                  Marshal.ReleaseComObject(m_ConnectionPoint);
                  m_ConnectionPoint = null;
                  m_aEventSinkHelpers = null;
                }
                // Stops at the first match, so one remove detaches one registration, and the stale
                // count is never used as a bound after removal.
                break;
              }
            }
          }
        }
      }
    }
    /// <summary>
    /// Same add and remove pattern as OnCoiButtonClicked, keyed on the repurposed-command delegate
    /// field.
    /// </summary>
    public event _IOfficeAddinEvents_OnRepurposedCommandEventHandler OnRepurposedCommand
    {
      add
      {
        int                         dwCookie;
        _IOfficeAddinEvents_SinkHelper pSinkHelper;
        lock(this)
        {
          if (null == m_ConnectionPoint)
          {
            Init();
          }
          pSinkHelper = new _IOfficeAddinEvents_SinkHelper();
          m_ConnectionPoint.Advise(pSinkHelper, out dwCookie);
          pSinkHelper.m_dwCookie = dwCookie;
          pSinkHelper.m_OnRepurposedCommandDelegate = value;
          m_aEventSinkHelpers.Add(pSinkHelper);
        }
      }
      remove
      {
        lock(this)
        {
          if (null != m_aEventSinkHelpers)
          {
            int                         dwEventSinkHelperCount = m_aEventSinkHelpers.Count;
            for (int i = 0; i < dwEventSinkHelperCount; i++)
            {
              _IOfficeAddinEvents_SinkHelper pSinkHelper = (_IOfficeAddinEvents_SinkHelper)m_aEventSinkHelpers[i];
              if ((null != pSinkHelper.m_OnRepurposedCommandDelegate) && pSinkHelper.m_OnRepurposedCommandDelegate.Equals(value))
              {
                m_aEventSinkHelpers.RemoveAt(i);
                m_ConnectionPoint.Unadvise(pSinkHelper.m_dwCookie);
                if (1 >= dwEventSinkHelperCount)
                {
                  Marshal.ReleaseComObject(m_ConnectionPoint);
                  m_ConnectionPoint = null;
                  m_aEventSinkHelpers = null;
                }
                break;
              }
            }
          }
        }
      }
    }
    /// <summary>
    /// Same add and remove pattern as OnCoiButtonClicked, keyed on the Word command delegate field.
    /// </summary>
    public event _IOfficeAddinEvents_OnWordCommandEventEventHandler OnWordCommandEvent
    {
      add
      {
        int                         dwCookie;
        _IOfficeAddinEvents_SinkHelper pSinkHelper;
        lock(this)
        {
          if (null == m_ConnectionPoint)
          {
            Init();
          }
          pSinkHelper = new _IOfficeAddinEvents_SinkHelper();
          m_ConnectionPoint.Advise(pSinkHelper, out dwCookie);
          pSinkHelper.m_dwCookie = dwCookie;
          pSinkHelper.m_OnWordCommandEventDelegate = value;
          m_aEventSinkHelpers.Add(pSinkHelper);
        }
      }
      remove
      {
        lock(this)
        {
          if (null != m_aEventSinkHelpers)
          {
            int                         dwEventSinkHelperCount = m_aEventSinkHelpers.Count;
            for (int i = 0; i < dwEventSinkHelperCount; i++)
            {
              _IOfficeAddinEvents_SinkHelper pSinkHelper = (_IOfficeAddinEvents_SinkHelper)m_aEventSinkHelpers[i];
              if ((null != pSinkHelper.m_OnWordCommandEventDelegate) && pSinkHelper.m_OnWordCommandEventDelegate.Equals(value))
              {
                m_aEventSinkHelpers.RemoveAt(i);
                m_ConnectionPoint.Unadvise(pSinkHelper.m_dwCookie);
                if (1 >= dwEventSinkHelperCount)
                {
                  Marshal.ReleaseComObject(m_ConnectionPoint);
                  m_ConnectionPoint = null;
                  m_aEventSinkHelpers = null;
                }
                break;
              }
            }
          }
        }
      }
    }
    /// <summary>
    /// The argument must implement IConnectionPointContainer or the cast throws; no connection
    /// point is looked up until the first handler is added.
    /// </summary>
    public _IOfficeAddinEvents_EventProvider(Object pCPC)
    {
      m_wkConnectionPointContainer = new WeakReference((IConnectionPointContainer)pCPC, false);
    }
    #region IDisposable Members
    public void Dispose()
    {
      // Runs the type's Finalize method through reflection, then suppresses finalization so the
      // runtime does not run it a second time.
      typeof(_IOfficeAddinEvents_EventProvider).GetMethod("Finalize", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(this, null);
      System.GC.SuppressFinalize(this);
    }
    #endregion
  }
}
