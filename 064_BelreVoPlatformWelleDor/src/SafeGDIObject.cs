/*
 * Wraps a GDI object handle so that, when it is released, the runtime deletes it through gdi32
 * DeleteObject. A zero handle counts as invalid, so it is never passed to DeleteObject.
 */
using System;
using System.Runtime.InteropServices;
using Microsoft.Win32.SafeHandles;

namespace BelreVo.Platform.WelleDor
{
    class SafeGDIObject : SafeHandle
    {
        [DllImport("gdi32.dll")]
        [return: MarshalAs(UnmanagedType.Bool)]
        private static extern bool DeleteObject(IntPtr hObject);

        public SafeGDIObject(IntPtr handle, bool ownsHandle)
            : base(handle, ownsHandle)
        {
        }

        protected override bool ReleaseHandle()
        {
            var oldHandle = handle;
            // The field is cleared before the delete call, so the instance no longer exposes the
            // stale handle. The DeleteObject result is returned to SafeHandle as the success of
            // the release.
            SetHandle(IntPtr.Zero);

            return DeleteObject(oldHandle);
        }

        public override bool IsInvalid
        {
            get { return handle == IntPtr.Zero; }
        }
    }
}
