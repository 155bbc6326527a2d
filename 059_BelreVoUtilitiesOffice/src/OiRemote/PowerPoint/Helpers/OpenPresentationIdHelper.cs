using System;
using System.Runtime.InteropServices;
using System.Security.Cryptography;

namespace BelreVo.Utilities.Office.OiRemote.PowerPoint.Helpers
{
    /// <summary>
    /// Computes stable runtime identifiers for open PowerPoint presentations using their
    /// underlying COM pointer.
    /// </summary>
    public static class OpenPresentationIdHelper
    {
        /// <summary>
        /// Gets a runtime-only identifier for the specified PowerPoint presentation.
        /// </summary>
        /// <param name="presentation">The presentation whose identifier should be resolved.</param>
        /// <returns>
        /// A stable identifier derived from the presentation's COM pointer. The identifier is only valid for as
        /// long as the PowerPoint instance that owns the presentation remains open.
        /// </returns>
        public static string GetOpenPresentationId(Microsoft.Office.Interop.PowerPoint.Presentation presentation)
        {
            if (presentation == null)
            {
                throw new ArgumentNullException(nameof(presentation));
            }

            // GetIUnknownForObject adds a COM reference; releasing it right away keeps the count
            // balanced, and the pointer value is still usable as a key because the presentation
            // object stays alive.
            IntPtr pointer = Marshal.GetIUnknownForObject(presentation);

            Marshal.Release(pointer);

            return HashComPointer(pointer);
        }

        private static string HashComPointer(IntPtr ptr)
        {
            // ToInt64 widens a 32-bit pointer, so the eight hashed bytes have the same layout in
            // both 32-bit and 64-bit processes.
            byte[] bytes = BitConverter.GetBytes(ptr.ToInt64());

            using (SHA256 sha256 = SHA256.Create())
            {
                // Only the first 8 of the 32 hash bytes are kept, giving 16 lowercase hex
                // characters, for example "3fa9c1...".
                return BitConverter.ToString(sha256.ComputeHash(bytes), 0, 8).Replace("-", "").ToLower();
            }
        }
    }
}
