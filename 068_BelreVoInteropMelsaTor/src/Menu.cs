namespace BelreVo.Interop.MelsaTor
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// Managed view of the _IButtonEvents source interface, connected through
    /// _IButtonEvents_EventProvider.
    /// </summary>
    [ComEventInterface(typeof(_IButtonEvents), typeof(_IButtonEvents_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface _IButtonEvents_Event
    {
        event _IButtonEvents_OnClickEventHandler OnClick;
    }

    /// <summary>
    /// Managed view of the _IMenuEvents source interface, connected through
    /// _IMenuEvents_EventProvider.
    /// </summary>
    [ComEventInterface(typeof(_IMenuEvents), typeof(_IMenuEvents_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface _IMenuEvents_Event
    {
        event _IMenuEvents_OnCloseEventHandler OnClose;
    }

    /// <summary>
    /// Coclass interface of ButtonClass: a menu button with its click event.
    /// </summary>
    [ComImport, Guid("81610EBC-C0CB-4577-AB3C-713C09F59CD6"), CoClass(typeof(ButtonClass))]
    public interface Button : IButton, _IButtonEvents_Event
    {
    }

    /// <summary>
    /// Coclass interface of MenuClass: a menu with its close event.
    /// </summary>
    [ComImport, Guid("410627AE-F508-48A4-9BA6-59CCF4535868"), CoClass(typeof(MenuClass))]
    public interface Menu : IMenu, _IMenuEvents_Event
    {
    }

    /// <summary>
    /// Coclass interface of ContextMenuClass.
    /// </summary>
    [ComImport, Guid("820A8D9C-F6DF-44EF-B790-809F8AB4E78A"), CoClass(typeof(ContextMenuClass))]
    public interface ContextMenu : IBelreVoContextMenu
    {
    }

    /// <summary>
    /// The click event on the coclass, forwarded by the runtime like its methods.
    /// </summary>
    public partial class ButtonClass
    {
        public virtual extern event _IButtonEvents_OnClickEventHandler OnClick;
    }

    /// <summary>
    /// The close event on the coclass, forwarded by the runtime like its methods.
    /// </summary>
    public partial class MenuClass
    {
        public virtual extern event _IMenuEvents_OnCloseEventHandler OnClose;
    }

    internal sealed partial class _IButtonEvents_EventProvider
    {
        event _IButtonEvents_OnClickEventHandler _IButtonEvents_Event.OnClick
        {
            add { add_OnClick(value); }
            remove { remove_OnClick(value); }
        }

        /// <summary>
        /// Teardown shared by Dispose: unadvises every sink still connected and releases the
        /// connection point.
        /// </summary>
        private void Finalize()
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    return;
                }
                foreach (_IButtonEvents_SinkHelper sinkHelper in this.m_aEventSinkHelpers)
                {
                    this.m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                }
                Marshal.ReleaseComObject(this.m_ConnectionPoint);
                this.m_ConnectionPoint = null;
                this.m_aEventSinkHelpers = null;
            }
        }
    }

    internal sealed partial class _IMenuEvents_EventProvider
    {
        event _IMenuEvents_OnCloseEventHandler _IMenuEvents_Event.OnClose
        {
            add { add_OnClose(value); }
            remove { remove_OnClose(value); }
        }

        /// <summary>
        /// Teardown shared by Dispose: unadvises every sink still connected and releases the
        /// connection point.
        /// </summary>
        private void Finalize()
        {
            lock (this)
            {
                if (this.m_ConnectionPoint == null)
                {
                    return;
                }
                foreach (_IMenuEvents_SinkHelper sinkHelper in this.m_aEventSinkHelpers)
                {
                    this.m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
                }
                Marshal.ReleaseComObject(this.m_ConnectionPoint);
                this.m_ConnectionPoint = null;
                this.m_aEventSinkHelpers = null;
            }
        }
    }
}
