using System.Runtime.InteropServices;
using EvtaTra;
using EvtaTra.Utilities;
using BelreVo.Interop.DataService;
using SDMUtilities.Models;

namespace BelreVo.SDM.Lib.Models
{
    /// <summary>
    /// TagRect class is used to communicate with Browser-land/PageViewer
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public struct TagRect
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="TagRect"/> class.
        /// </summary>
        /// <param name="left">The left.</param>
        /// <param name="top">The top.</param>
        /// <param name="right">The right.</param>
        /// <param name="bottom">The bottom.</param>
        public TagRect(int left, int top, int right, int bottom)
        {
            // With sequential layout and I4 marshalling, the native side sees four 32-bit integers
            // in field declaration order. Reordering the fields changes the marshalled layout.
            Left = left;
            Top = top;
            Right = right;
            Bottom = bottom;
        }

        /// <summary>
        /// Gets the left.
        /// </summary>
        /// <value>
        /// The left.
        /// </value>
        [MarshalAs(UnmanagedType.I4)] public int Left;
        /// <summary>
        /// Gets the top.
        /// </summary>
        /// <value>
        /// The top.
        /// </value>
        [MarshalAs(UnmanagedType.I4)] public int Top;
        /// <summary>
        /// Gets the right.
        /// </summary>
        /// <value>
        /// The right.
        /// </value>
        [MarshalAs(UnmanagedType.I4)] public int Right;
        /// <summary>
        /// Gets the bottom.
        /// </summary>
        /// <value>
        /// The bottom.
        /// </value>
        [MarshalAs(UnmanagedType.I4)] public int Bottom;
    }
}
