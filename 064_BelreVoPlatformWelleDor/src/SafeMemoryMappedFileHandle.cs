using System;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace BelreVo.Platform.WelleDor
{
    /// <summary>
    /// Managed wrapper for OS memory-mapped file.
    /// </summary>
    internal class SafeMemoryMappedFileHandle : SafeHandle
    {
        /// <summary>
        /// Memory-mapped file protection attributes.
        /// </summary>
        [Flags]
        public enum FileMapProtection : uint
        {
            /// <summary>
            /// Values are the Win32 page and section protection flags and are passed unchanged to
            /// CreateFileMapping.
            /// </summary>
            SectionCommit = 0x08000000,
            SectionImage = 0x01000000,
            SectionNoCache = 0x10000000,
            SectionReserve = 0x04000000,
            PageReadonly = 0x00000002,
            PageReadWrite = 0x00000004,
            PageWriteCopy = 0x00000008,
            PageExecuteRead = 0x00000020,
            PageExecuteReadWrite = 0x00000040
        }

        /// <summary>
        /// Win32 constant.
        /// </summary>
        private static IntPtr INVALID_HANDLE_VALUE = new IntPtr(-1);

        /// <summary>
        /// Creates a file mapping object.
        /// </summary>
        /// <param name="hFile">If this parameter is INVALID_HANDLE_VALUE, the calling process must also specify a mapping object size in the dwMaximumSizeHigh and dwMaximumSizeLow parameters. This parameter can also be NULL, in which case CreateFileMapping creates a file mapping object for a file that the system pages using its paging file.</param>
        /// <param name="lpFileMappingAttributes">A pointer to a SECURITY_ATTRIBUTES structure that determines whether a returned handle can be inherited by child processes.</param>
        /// <param name="flProtect">Specifies the page protection of the file mapping object.</param>
        /// <param name="dwMaximumSizeHigh">Specifies the high-order 32 bits of the maximum size of the file mapping object.</param>
        /// <param name="dwMaximumSizeLow">Specifies the low-order 32 bits of the maximum size of the file mapping object.</param>
        /// <param name="lpName">The name of the file mapping object.</param>
        /// <returns>InvalidHandle if error, or a handle to the newly created mapping object.</returns>
        [DllImport("kernel32", SetLastError = true, CharSet = CharSet.Auto)]
        private static extern IntPtr CreateFileMapping(IntPtr hFile, IntPtr lpFileMappingAttributes, FileMapProtection flProtect, uint dwMaximumSizeHigh, uint dwMaximumSizeLow, [MarshalAs(UnmanagedType.LPTStr)] string lpName);

        /// <summary>
        /// Closes an open object handle.
        /// </summary>
        /// <returns>Whether the handle was successfully closed.</returns>
        [DllImport("kernel32", CharSet = CharSet.Auto, ExactSpelling = true, SetLastError = true)]
        internal static extern bool CloseHandle(IntPtr hObject);   // handle to object 

        /// <summary>
        /// Initializes a new instance of the SafeMemoryMappedFileHandle class.
        /// </summary>
        /// <param name="name">The file mapping name.</param>
        /// <param name="size">The file mapping size, in bytes.</param>
        /// <param name="protection">The file mapping protection attributes.</param>
        /// <exception cref="System.ComponentModel.Win32Exception">Thrown if the file mapping could not be created.</exception>
        public SafeMemoryMappedFileHandle(string name, uint size, FileMapProtection protection)
            : base(CreateFileMapping(INVALID_HANDLE_VALUE, IntPtr.Zero, protection, 0, size, name), true)
        {
            // CreateFileMapping reports failure with null, not INVALID_HANDLE_VALUE, so that is
            // the value IsInvalid tests.
            if (IsInvalid)
            {
                throw new Win32Exception();
            }
        }

        /// <summary>
        /// Check whether the MMF handle is invalid.
        /// </summary>
        public override bool IsInvalid
        {
            get
            {
                // Only null counts as invalid. After ReleaseHandle the stored value is -1, which
                // this test does not treat as invalid.
                return this.handle.Equals(IntPtr.Zero);
            }
        }

        /// <summary>
        /// Releases mapping object handle.
        /// </summary>
        /// <returns>Whether unmanaged resources were successfully released.</returns>
        protected override bool ReleaseHandle()
        {
            // The handle is copied before being overwritten so that the original value is the one
            // closed.
            IntPtr hObject = this.handle;
            SetHandle(INVALID_HANDLE_VALUE);
            return CloseHandle(hObject);
        }
    }
}
