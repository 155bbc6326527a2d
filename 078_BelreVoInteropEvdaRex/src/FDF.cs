namespace BelreVo.Interop.EvdaRex
{
    using System.Runtime.InteropServices;

    /// <summary>
    /// Managed view of the _IFDFEvents source interface, connected through
    /// _IFDFEvents_EventProvider.
    /// </summary>
    [ComEventInterface(typeof(_IFDFEvents), typeof(_IFDFEvents_EventProvider)), TypeLibType(TypeLibTypeFlags.FHidden), ComVisible(false)]
    public interface _IFDFEvents_Event
    {
        event _IFDFEvents_OnMessageEventHandler OnMessage;
        event _IFDFEvents_OnControlEventHandler OnControl;
    }

    /// <summary>
    /// Coclass interface of FDFClass: the feed with its message and control events.
    /// </summary>
    [ComImport, Guid("63B7DFB4-713B-41B1-AA62-90C2865E7C19"), CoClass(typeof(FDFClass))]
    public interface FDF : IFDF, _IFDFEvents_Event
    {
    }

    /// <summary>
    /// Coclass interface of RT_MessageClass: one message of the feed.
    /// </summary>
    [ComImport, Guid("1322AB23-E8E2-483C-9DB8-F6E8792AD7EC"), CoClass(typeof(RT_MessageClass))]
    public interface RT_Message : IRT_Message
    {
    }

    /// <summary>
    /// The events of the source interface on the coclass, forwarded to the feed server like its
    /// methods.
    /// </summary>
    public partial class FDFClass
    {
        public virtual event _IFDFEvents_OnMessageEventHandler OnMessage
        {
            add { _server.OnMessage += value; }
            remove { _server.OnMessage -= value; }
        }

        public virtual event _IFDFEvents_OnControlEventHandler OnControl
        {
            add { _server.OnControl += value; }
            remove { _server.OnControl -= value; }
        }
    }

    internal sealed partial class _IFDFEvents_EventProvider
    {
        event _IFDFEvents_OnMessageEventHandler _IFDFEvents_Event.OnMessage
        {
            add { add_OnMessage(value); }
            remove { remove_OnMessage(value); }
        }

        event _IFDFEvents_OnControlEventHandler _IFDFEvents_Event.OnControl
        {
            add { add_OnControl(value); }
            remove { remove_OnControl(value); }
        }
    }
}
