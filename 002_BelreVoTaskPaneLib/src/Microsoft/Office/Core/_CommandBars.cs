/*
 * Local declaration of Office's command bar collection interface, matched to the COM type by its
 * GUID. It declares only FindControl, with Item as the default member, and it can be enumerated.
 */
using System;
using System.Collections;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, CompilerGenerated, DefaultMember("Item"), TypeIdentifier]
    [Guid("000C0302-0000-0000-C000-000000000046")]
    public interface _CommandBars : _IMsoDispObj, IEnumerable
    {
        /// <summary>
        /// Searches by control type, id, tag and visibility. Each criterion is an optional VARIANT.
        /// The match comes back as a COM interface.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x60030008)]
        CommandBarControl FindControl(
            [In, Optional, MarshalAs(UnmanagedType.Struct)] object Type,
            [In, Optional, MarshalAs(UnmanagedType.Struct)] object Id,
            [In, Optional, MarshalAs(UnmanagedType.Struct)] object Tag,
            [In, Optional, MarshalAs(UnmanagedType.Struct)] object Visible);
    }
}
