/*
 * Declares the Office ribbon COM interfaces by their fixed GUIDs, so the host can ask the add-in
 * for its ribbon XML and pass it clicked controls.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.CompilerServices;

namespace Microsoft.Office.Core
{
    [ComImport()]
    [Guid("000C0395-0000-0000-C000-000000000046")]
    public partial interface IRibbonControl
    {
        /// <summary>
        /// ProcessRibbonCommand switches on the string this property returns.
        /// </summary>
        [DispId(1)]
        string Id { [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] [DispId(1)] get; }
    }

    [ComImport()]
    [Guid("000C0396-0000-0000-C000-000000000046")]
    public interface IRibbonExtensibility
    {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetCustomUI([In, MarshalAs(UnmanagedType.BStr)] string RibbonID);
    }
}
