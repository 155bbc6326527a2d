/*
 * Delegate for an explorer-closed callback, receiving a native handle as IntPtr.
 */
using System;

namespace BelreVo.Utilities.Office.Outlook
{
    internal delegate void OutlookExplorerClosedEventHandler(IntPtr handle);
}
