/*
 * Describes the VBA Collection object to .NET so managed code can add, look up, count, remove and
 * enumerate its items through COM. Items, keys and positions travel as VARIANTs boxed in object.
 */
namespace BelreVo.Interop.VBA
{
  using System;
  using System.Reflection;
  using System.Runtime.CompilerServices;
  using System.Runtime.InteropServices;
  using System.Collections;

  [TypeIdentifier, ComImport, DefaultMember("Item"), Guid("A4C46780-499F-101B-BB78-00AA00383CBB")]
  public interface _Collection : IEnumerable
  {
    /// <summary>
    /// Index may be a 1-based position or a string key, and an unknown key or out-of-range position
    /// raises an error.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0)]
    [return: MarshalAs(UnmanagedType.Struct)]
    object Item([In, MarshalAs(UnmanagedType.Struct)] ref object Index);
    /// <summary>
    /// Key, Before and After may be omitted. Give Before or After, not both, and a key already
    /// present is rejected.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(1)]
    void Add([In, MarshalAs(UnmanagedType.Struct)] ref object Item, [In, Optional, MarshalAs(UnmanagedType.Struct)] ref object Key, [In, Optional, MarshalAs(UnmanagedType.Struct)] ref object Before, [In, Optional, MarshalAs(UnmanagedType.Struct)] ref object After);
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(2)]
    int Count();
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(3)]
    void Remove([In, MarshalAs(UnmanagedType.Struct)] ref object Index);
    /// <summary>
    /// -4 is DISPID_NEWENUM, and the marshaler wraps the returned IEnumVARIANT so foreach works.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(-4)]
    [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType="System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=2.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
    IEnumerator GetEnumerator();
  }
}
