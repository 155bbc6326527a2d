using System;
using System.Collections.Generic;

namespace DMUtilities
{
    /// <summary>
    ///     Helper class to handle enumerating windows in threads
    /// </summary>
    public class EnumThreadWindows
    {
        /// <summary>
        /// Create windows enuerator in a thread with specific threadId
        /// </summary>
        /// <param name="threadId">Specific Thread Id</param>
        public EnumThreadWindows(int threadId)
        {
            // No value is passed to the callback; the list fills through the instance method
            // instead.
            var pointer = IntPtr.Zero;
            // Enumeration runs inside the constructor, so HWnds is complete as soon as the object
            // exists and never refreshes afterwards.
            Win.EnumThreadWindows(threadId, WindowEnumCallback, ref pointer);
        }

        /// <summary>
        /// Callback method called once for each window found
        /// </summary>
        /// <param name="hWnd">Window Handle</param>
        /// <param name="intPtr">App defined value; unused.</param>
        /// <returns>Typically true unless you want to stop the enumeration</returns>
        bool WindowEnumCallback(IntPtr hWnd, ref IntPtr intPtr)
        {
            return AddWindowHandle(hWnd);
        }

        /// <summary>
        /// List of handles found
        /// </summary>
        public List<IntPtr> HWnds { get; } = new List<IntPtr>();

        /// <summary>
        /// Validates and adds a handle to the HWnds collection for visible and enabled windows
        /// </summary>
        /// <param name="HWnd">Handle of enumerated window</param>
        /// <returns>true to continue enumeration</returns>
        protected bool AddWindowHandle(IntPtr HWnd)
        {
            // Hidden or disabled windows are skipped, so HWnds may be empty even when the thread
            // owns windows.
            if (Win.IsWindowVisible(HWnd) && Win.IsWindowEnabled(HWnd))
            {
                HWnds.Add(HWnd);
            }

            // Always true, so a single rejected window never stops the enumeration.
            return true;
        }
    }
}
