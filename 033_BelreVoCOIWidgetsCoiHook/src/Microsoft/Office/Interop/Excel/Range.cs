/*
 * Declares Excel's range as a dispatch-only COM interface, so each call goes through IDispatch by
 * the DispId given rather than by member name. Rows and Columns both return another Range, so
 * calls can chain, as in range.Rows.Count. The partial modifier lets these members join any other
 * declarations of the same interface.
 */
namespace Microsoft.Office.Interop.Excel
{
    /// <summary>
    /// This is the below class with DispId(0) added as it is not included in old version of interop that our code is compiled against
    /// </summary>
    [
        System.Runtime.InteropServices.ComImport(),
        System.Runtime.InteropServices.Guid("00020846-0000-0000-C000-000000000046"),
        System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)
    ]
    public partial interface Range : System.Collections.IEnumerable
    {
        #region DispID: 258
        /// <summary>
        /// The property and its getter both carry DispId 258, so the dispatch call is made by that
        /// number.
        /// </summary>
        [System.Runtime.InteropServices.DispId(258)]
        Range Rows
        {
            // The returned COM object is marshaled as an interface pointer and handed back typed
            // as Range.
            [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.InteropServices.DispId(258)]
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            get;
        }
        #endregion
        #region DispID: 118
        /// <summary>
        /// Count returns a plain int, so its getter needs no MarshalAs, unlike Rows and Columns.
        /// </summary>
        [System.Runtime.InteropServices.DispId(118)]
        int Count
        {
            [System.Runtime.InteropServices.DispId(118)]
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            get;
        }
        #endregion
        #region DispID: 241
        /// <summary>
        /// Columns mirrors Rows, using DispId 241 and returning a Range in the same way.
        /// </summary>
        [System.Runtime.InteropServices.DispId(241)]
        Range Columns
        {
            [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.InteropServices.DispId(241)]
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.PreserveSig | System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            get;
        }
        #endregion
    }
}
