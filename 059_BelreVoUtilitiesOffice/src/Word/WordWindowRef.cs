using System;
using System.Diagnostics.CodeAnalysis;
using BelreVo.Utilities.Atlas;
using Microsoft.Office.Interop.Word;

namespace BelreVo.Utilities.Office.Word
{
    #pragma warning disable 108
    public class WordWindowRef
    {
        /// <summary>
        /// This is a constant which is used by the GetComObjectByWindowHandle
        /// method.
        /// </summary>
        private const uint ObjIdNativeOm = 0xFFFFFFF0;
        private IntPtr _windowHandle;
        private Microsoft.Office.Interop.Word.Window _window;

        /// <summary>
        /// This method is used by WordEditorMonitor to determine whether or not
        /// it should continue monitoring a given Word editor window.
        /// </summary>
        /// <returns>Whether or not the window handle is valid.</returns>
        public bool IsValid
        {
            get
            {
                // A zero handle stays invalid for good; this covers both a zero handle in the
                // constructor and a handle cleared below.
                if (_windowHandle == IntPtr.Zero)
                    return false;

                // Use this, as _window is null for overlays
                if (!WinApi.IsWindow(_windowHandle))
                {
                    // Clearing the handle makes later checks return false straight away without
                    // calling the Win32 API again.
                    _windowHandle = IntPtr.Zero;
                    _window = null;
                    return false;
                }

                if (_window != null)
                {
                    return true;
                }
                // The Window is resolved lazily and retried on every check until it succeeds, so a
                // handle that is live but has no Word window is reported as not valid.
                SetWindow();
                return _window != null;
            }
        }   
        
        /// <returns>The last valid window.</returns>
        public Microsoft.Office.Interop.Word.Window Window
        {
            get
            {
                if (!IsValid)
                    return null;
                return _window;
            }
        }

        /// <returns>The handle to the window.</returns>
        public IntPtr WindowHandle
        {
            get { return _windowHandle; }
        }

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="windowHandle">The window handle to the Word
        /// window.</param>
        public WordWindowRef(IntPtr windowHandle)
        {
            _windowHandle = windowHandle;
        }

        /// <summary>
        /// This method retrieves the Word Window instance from the active Word
        /// pane.
        /// </summary>
        private void SetWindow()
        {
            try
            {
                object pdispWindow = null;
                Guid iid = typeof(Microsoft.Office.Interop.Word.Window).GUID;
                // The requested interface ID is the Word Window GUID, so the object that comes
                // back can be cast directly.
                WinApi.AccessibleObjectFromWindow(_windowHandle, ObjIdNativeOm,
                                                  ref iid, ref pdispWindow);

                if (pdispWindow == null)
                    return;
                var window = pdispWindow as Microsoft.Office.Interop.Word.Window;
                if (window == null)
                    return;

                // This check is needed because Word doesn't
                // necessarily invalidate its Window object if
                // it's undocked.
                if (window.Document == null)
                    return;

                _window = window;
            }
            catch (Exception e)
            {
                // Failures leave _window null, which IsValid treats as not yet valid, and are
                // logged at info level only.
                OfficeLogger.Info(e);
            }
        }
    }
}
