/*
 * Dispatch-only declaration of Excel's Areas collection, matched to the COM type by its GUID. It
 * exists so that code can enumerate the separate areas of a range.
 */
using System;
using System.Collections;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, CompilerGenerated, TypeIdentifier]
    [DefaultMember("_Default")]
    [InterfaceType(2)] //(short) ComInterfaceType.InterfaceIsIDispatch
    [Guid("00020860-0000-0000-C000-000000000046")]
    public partial interface Areas : IEnumerable
    {
        /// <summary>
        /// DispId -4 is the standard COM enumerator member. The custom marshaler wraps the returned
        /// IEnumVARIANT as a .NET IEnumerator so that foreach works, and new replaces the inherited
        /// IEnumerable method.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        [DispId(-4)]
        new IEnumerator GetEnumerator();
    }
}
