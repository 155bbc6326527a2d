/*
 * Delegate for an inspector-closed callback, receiving a native handle as IntPtr.
 */
using System;

namespace BelreVo.Utilities.Office.Outlook
{
    internal delegate void OutlookInspectorClosedEventHandler(IntPtr handle);
}
