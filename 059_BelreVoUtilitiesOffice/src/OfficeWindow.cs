/*
 * Finds the window handle of the active Office application. It first asks the COI director
 * directly. Only when that call fails with a COMException does it fall back to building an
 * application wrapper from the director's context, for Excel, PowerPoint, Word or Outlook, and
 * reading that wrapper's handle. Any other exception ends the search with false.
 */
using System;
using System.Runtime.InteropServices;
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.Outlook;
using BelreVo.Utilities.Office.PowerPoint;
using BelreVo.Utilities.Office.Word;

namespace BelreVo.Utilities.Office
{
    public class OfficeWindow
    {
        /// <summary>
        /// If an Office application is active, return its Hwnd.
        /// </summary>
        /// <param name="hwnd">An output parameter to receive the Handle to the Window of the Active Office Application</param>
        /// <returns>True, if we found an Office in Focus app and its window. False otherwise.</returns>
        public static bool GetActiveOfficeWindow(ICoiDirectorInternal director, out IntPtr hwnd)
        {
            try
            {
                // Success here returns true even if the handle is zero, unlike the fallback below.
                hwnd = (IntPtr) director.GetActiveWindow();
                return true;
            }
            catch (COMException) { }
            catch(Exception)
            {
                Log.Warn("Failed to get current Office window handle");
                hwnd = IntPtr.Zero;
                return false;
            }
            
            // Reached only after a COMException, with hwnd still unassigned until the end. This
            // fallback lies outside the try, so exceptions from the context or the wrappers reach
            // the caller.
            OfficeApplication activeOfficeApplication = null;
            
            CoiContext context = director.Context;

            object contextApp = context.Application;
            // The first flag that matches picks the wrapper; the as casts give null if the
            // application object is of a different type.
            if (context.IsExcel)
            {
                activeOfficeApplication = new ExcelApplication(contextApp as Microsoft.Office.Interop.Excel.Application);
            }
            else if (context.IsPowerPoint)
            {
                activeOfficeApplication = new PowerPointApplication(contextApp as Microsoft.Office.Interop.PowerPoint.Application);
            }
            else if (context.IsWord)
            {
                activeOfficeApplication = new WordApplication(contextApp as Microsoft.Office.Interop.Word.Application);
            }
            else if (context.IsOutlook)
            {
                activeOfficeApplication = new OutlookApplication(contextApp as Microsoft.Office.Interop.Outlook.Application);
            }
            else
            {
                // An unknown application leaves the wrapper null, so hwnd becomes zero and false
                // is returned.
                Log.Warn(string.Format("Unexpected application encountered when trying to find a valid hwnd: {0}", context.AppName));
            }
                        
            hwnd = activeOfficeApplication == null ? IntPtr.Zero : activeOfficeApplication.Hwnd;

            // The fallback reports success only for a nonzero handle.
            return (hwnd != IntPtr.Zero);
        }

    }
}
