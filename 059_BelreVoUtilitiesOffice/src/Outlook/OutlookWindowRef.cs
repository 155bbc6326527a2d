/*
 * Pairs a native window handle with the kind of Outlook window it belongs to; both are fixed when
 * the object is built.
 */
using System;

namespace BelreVo.Utilities.Office.Outlook
{
    [System.Diagnostics.DebuggerDisplay("{Handle} => ({Type})")]
    public class OutlookWindowRef
    {
        public OutlookHandleType Type { get; private set; }
        public IntPtr Handle { get; private set; }

        public OutlookWindowRef(OutlookHandleType type, IntPtr handle)
        {
            Type = type;
            Handle = handle;
        }
    }
}
