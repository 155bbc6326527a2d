// Stands in for Office (Outlook): the events of an item: BeforeDelete, Write (save), Send and Close, each
// of which a handler can cancel.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    public delegate void ItemEvents_10_BeforeDeleteEventHandler(object Item, ref bool Cancel);

    public delegate void ItemEvents_10_WriteEventHandler(ref bool Cancel);

    public delegate void ItemEvents_10_SendEventHandler(ref bool Cancel);

    public delegate void ItemEvents_10_CloseEventHandler(ref bool Cancel);

    [ComImport, Guid("D727F2F9-6423-4DCB-8185-E02D0492FAB9")]
    public interface ItemEvents_10_Event
    {
        event ItemEvents_10_BeforeDeleteEventHandler BeforeDelete;
        event ItemEvents_10_WriteEventHandler Write;
        event ItemEvents_10_SendEventHandler Send;
        event ItemEvents_10_CloseEventHandler Close;
    }

    /// <summary>The handlers of an item's events, and the raising of them; true when no handler cancelled.</summary>
    internal sealed class ItemEvents
    {
        public ItemEvents_10_BeforeDeleteEventHandler BeforeDelete;
        public ItemEvents_10_WriteEventHandler Write;
        public ItemEvents_10_SendEventHandler Send;
        public ItemEvents_10_CloseEventHandler Close;

        public bool OnBeforeDelete(object item)
        {
            bool cancel = false;
            BeforeDelete?.Invoke(item, ref cancel);
            return !cancel;
        }

        public bool OnWrite()
        {
            bool cancel = false;
            Write?.Invoke(ref cancel);
            return !cancel;
        }

        public bool OnSend()
        {
            bool cancel = false;
            Send?.Invoke(ref cancel);
            return !cancel;
        }

        public bool OnClose()
        {
            bool cancel = false;
            Close?.Invoke(ref cancel);
            return !cancel;
        }
    }
}
