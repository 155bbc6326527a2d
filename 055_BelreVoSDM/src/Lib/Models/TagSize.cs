/*
 * Defines two structs with the same layout, each holding two 32-bit signed integers, cx then cy,
 * for unmanaged interop.
 */
using System.Runtime.InteropServices;

namespace BelreVo.SDM.Lib.Models
{
    public struct TagSize
    {
        /// <summary>
        /// Structs default to sequential layout, so cx sits before cy in unmanaged memory.
        /// </summary>
        [MarshalAs(UnmanagedType.I4)]
        public int cx;
        [MarshalAs(UnmanagedType.I4)]
        public int cy;
    }

    public struct TagSizel
    {
        [MarshalAs(UnmanagedType.I4)]
        public int cx;
        [MarshalAs(UnmanagedType.I4)]
        public int cy;
    }
}
