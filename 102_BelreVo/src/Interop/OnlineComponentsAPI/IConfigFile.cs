/*
 * Declares the COM contract the assembly resolver uses to read component configuration, with
 * strings and string arrays marshaled as BSTRs and SAFEARRAYs. The resolver loads the user's
 * current configuration first, then lists entry ids and queries each entry's keys and values.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace BelreVo.Interop.OnlineComponentsAPI
{
    /// <summary>
    /// COM interface of the component configuration; dispatch identifiers select the server's
    /// methods, so they must match it.
    /// </summary>
    [ComImport]
    [Guid("EF43AB6E-72A7-4C51-A353-F967AB429078")]
    public interface IConfigFile
    {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetFullPathFromGuid([In][MarshalAs(UnmanagedType.BStr)] string guidStr);

        /// <summary>
        /// The SAFEARRAY of BSTRs arrives as an Array, which the resolver casts to string[].
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(3)]
        [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_BSTR)]
        Array GetGuids();

        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(4)]
        [return: MarshalAs(UnmanagedType.SafeArray, SafeArraySubType = VarEnum.VT_BSTR)]
        Array GetKeys([In][MarshalAs(UnmanagedType.BStr)] string guidStr);

        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(5)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string GetKeyValue([In][MarshalAs(UnmanagedType.BStr)] string guidStr, [In][MarshalAs(UnmanagedType.BStr)] string keyStr);

        /// <summary>
        /// The resolver calls this first, with true, before any query.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(8)]
        void LoadFromUsersCurrentConfig([In] bool bRegisterThisProcess);
    }
}
