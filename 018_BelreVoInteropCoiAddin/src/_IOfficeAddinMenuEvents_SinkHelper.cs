/*
 * Forwards the image-loading event of a COM connection point to a .NET delegate that returns a
 * picture. The provider keeps a weak reference to the container and finds the connection point on
 * the first add. It then advises one sink per added handler, storing each cookie. Remove unadvises
 * the first matching sink and, once none remain, releases the connection point.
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
  [TypeLibType(TypeLibTypeFlags.FHidden), ClassInterface(ClassInterfaceType.None)]
  public sealed class _IOfficeAddinMenuEvents_SinkHelper : _IOfficeAddinMenuEvents
  {
    /// <summary>
    /// Cookie from Advise, handed to Unadvise when this sink's handler is removed.
    /// </summary>
    public int                              m_dwCookie;
    public _IOfficeAddinMenuEvents_OnLoadImagesEventHandler     m_OnLoadImagesDelegate;
    internal _IOfficeAddinMenuEvents_SinkHelper()
    {
      m_dwCookie                        = 0;
      m_OnLoadImagesDelegate            = null;
    }
    /// <summary>
    /// Returns the delegate's picture, or null when no delegate is set on this sink.
    /// </summary>
    public stdole.IPictureDisp OnLoadImages(String imageId)
    {
      if (null != m_OnLoadImagesDelegate)
      {
        return m_OnLoadImagesDelegate(imageId);
      }
      return null;
    }
  }
  internal sealed partial class _IOfficeAddinMenuEvents_EventProvider : _IOfficeAddinMenuEvents_Event, IDisposable
  {
    private WeakReference           m_wkConnectionPointContainer;
    private ArrayList               m_aEventSinkHelpers;
    private IConnectionPoint        m_ConnectionPoint;
    private void Init()
    {
      IConnectionPoint              pConnPt = null;
      Guid                          gEventGuid = new Guid(new byte[] { 15, 24, 232, 227, 177, 197, 194, 71, 139, 162, 238, 165, 132, 103, 49, 13 });
      ((IConnectionPointContainer)m_wkConnectionPointContainer.Target).FindConnectionPoint(ref gEventGuid, out pConnPt);
      m_ConnectionPoint = (IConnectionPoint)pConnPt;
      m_aEventSinkHelpers = new ArrayList();
    }
    /// <summary>
    /// Each add advises a fresh sink, so a delegate added twice is called twice per event and needs
    /// two removes.
    /// </summary>
    public event _IOfficeAddinMenuEvents_OnLoadImagesEventHandler OnLoadImages
    {
      add
      {
        int                         dwCookie;
        _IOfficeAddinMenuEvents_SinkHelper pSinkHelper;
        lock(this)
        {
          if (null == m_ConnectionPoint)
          {
            // Looks up the connection point and creates a new sink list whenever none is held,
            // including after the last handler was removed.
            Init();
          }
          pSinkHelper = new _IOfficeAddinMenuEvents_SinkHelper();
          m_ConnectionPoint.Advise(pSinkHelper, out dwCookie);
          pSinkHelper.m_dwCookie = dwCookie;
          pSinkHelper.m_OnLoadImagesDelegate = value;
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
              _IOfficeAddinMenuEvents_SinkHelper pSinkHelper = (_IOfficeAddinMenuEvents_SinkHelper)m_aEventSinkHelpers[i];
              if ((null != pSinkHelper.m_OnLoadImagesDelegate) && pSinkHelper.m_OnLoadImagesDelegate.Equals(value))
              {
                m_aEventSinkHelpers.RemoveAt(i);
                m_ConnectionPoint.Unadvise(pSinkHelper.m_dwCookie);
                // The count was taken before removal, so 1 means the list is now empty; the
                // connection point is released and both fields reset.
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
    /// Throws if the argument is not an IConnectionPointContainer; no COM lookup happens until the
    /// first handler is added.
    /// </summary>
    public _IOfficeAddinMenuEvents_EventProvider(Object pCPC)
    {
      m_wkConnectionPointContainer = new WeakReference((IConnectionPointContainer)pCPC, false);
    }
    #region IDisposable Members
    public void Dispose()
    {
      // Invokes the type's Finalize method by reflection, then suppresses finalization so it is
      // not run again by the runtime.
      typeof(_IOfficeAddinMenuEvents_EventProvider).GetMethod("Finalize", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(this, null);
      System.GC.SuppressFinalize(this);
    }
    #endregion
  }
}
