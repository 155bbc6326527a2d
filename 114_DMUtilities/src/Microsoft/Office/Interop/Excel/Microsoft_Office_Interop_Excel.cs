/*
 * Declares dispatch-only COM interfaces for borders, rich-text character runs, fonts and cell
 * fills, plus the handler signature for a workbook's before-close event, all marked for type
 * equivalence with Excel's own types. Each interface member is reached through IDispatch by its
 * DispId, so those ids decide which Excel property runs, not the member names or their order.
 * Values cross as VARIANTs boxed in object, while the ExcelAccess wrapper interfaces use nullable
 * CLR types, so callers must convert and allow for null or DBNull.Value.
 */
namespace Microsoft.Office.Interop.Excel
{
  using System;
  using System.Runtime.CompilerServices;
  using System.Runtime.InteropServices;
  using System.Collections;

  /// <summary>
  /// Wb arrives as an interface pointer, and Cancel is passed in and back out. A handler that sets
  /// Cancel to true asks Excel to keep the workbook open.
  /// </summary>
  [TypeIdentifier("00020813-0000-0000-c000-000000000046", "Microsoft.Office.Interop.Excel.AppEvents_WorkbookBeforeCloseEventHandler")]
  public delegate void AppEvents_WorkbookBeforeCloseEventHandler([MarshalAs(UnmanagedType.Interface), In] Workbook Wb, [In, Out] ref bool Cancel);

  [ComImport, Guid("00020854-0000-0000-C000-000000000046"), InterfaceType((short) 2), TypeIdentifier]
  public partial interface Border
  {
    /// <summary>
    /// DispId 99 (0x63) is Color on Border, Borders, Font and Interior. Ids are scoped to each
    /// interface, so the reuse is not a clash. Keep the property and both accessors on the same id.
    /// </summary>
    [DispId(99)]
    object Color
    {
      // VT_NULL arrives as DBNull.Value and VT_EMPTY as null, so check before casting.
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(99)]
      [return: MarshalAs(UnmanagedType.Struct)]
      get;
      // The VARIANT type follows the boxed CLR type: a boxed int goes as VT_I4 and a double as
      // VT_R8.
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(99)]
      [param: In, MarshalAs(UnmanagedType.Struct)]
      set;
    }
    /// <summary>
    /// 0x61 is 97. This is the palette index, distinct from the RGB value under DispId 99.
    /// </summary>
    [DispId(0x61)]
    object ColorIndex
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x61)]
      [return: MarshalAs(UnmanagedType.Struct)]
      get;
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x61)]
      [param: In, MarshalAs(UnmanagedType.Struct)]
      set;
    }
    /// <summary>
    /// 0x77 is 119, one below Weight's 120, so swapping the two ids would swap the properties.
    /// </summary>
    [DispId(0x77)]
    object LineStyle
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x77)]
      [return: MarshalAs(UnmanagedType.Struct)]
      get;
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x77)]
      [param: In, MarshalAs(UnmanagedType.Struct)]
      set;
    }
    /// <summary>
    /// Takes a border weight code boxed as object, which IExcelBordersFormat carries as int?.
    /// </summary>
    [DispId(120)]
    object Weight
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(120)]
      [return: MarshalAs(UnmanagedType.Struct)]
      get;
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(120)]
      [param: In, MarshalAs(UnmanagedType.Struct)]
      set;
    }
  }

  /// <summary>
  /// Enumerating yields Border objects, and the Color, ColorIndex, LineStyle and Weight set here
  /// apply to every border in the collection rather than one edge.
  /// </summary>
  [ComImport, Guid("00020855-0000-0000-C000-000000000046"), InterfaceType((short) 2), TypeIdentifier]
  public interface Borders : IEnumerable
  {
    /// <summary>
    /// Same id as Border.Color. On the collection, a read can come back null when the borders
    /// differ.
    /// </summary>
    [DispId(99)]
    object Color
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(99)]
      [return: MarshalAs(UnmanagedType.Struct)]
      get;
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(99)]
      [param: In, MarshalAs(UnmanagedType.Struct)]
      set;
    }
    /// <summary>
    /// Sets the palette index for all borders at once, and IExcelBordersFormat maps it to int?.
    /// </summary>
    [DispId(0x61)]
    object ColorIndex
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x61)]
      [return: MarshalAs(UnmanagedType.Struct)]
      get;
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x61)]
      [param: In, MarshalAs(UnmanagedType.Struct)]
      set;
    }
    /// <summary>
    /// DispId 0 is DISPID_VALUE, the default member. IndexerName renames the CLR indexer to
    /// _Default, but C# callers still write borders[index].
    /// </summary>
    [IndexerName("_Default"), DispId(0)]
    Border this[[In] XlBordersIndex Index]
    {
      // The result is marshaled as a plain interface pointer and wrapped as Border.
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0)]
      [return: MarshalAs(UnmanagedType.Interface)]
      get;
    }
    /// <summary>
    /// Uses 0x77 as on Border, and a write here sets the line style of every border in the
    /// collection.
    /// </summary>
    [DispId(0x77)]
    object LineStyle
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x77)]
      [return: MarshalAs(UnmanagedType.Struct)]
      get;
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x77)]
      [param: In, MarshalAs(UnmanagedType.Struct)]
      set;
    }
    [DispId(120)]
    object Weight
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(120)]
      [return: MarshalAs(UnmanagedType.Struct)]
      get;
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(120)]
      [param: In, MarshalAs(UnmanagedType.Struct)]
      set;
    }
  }

  /// <summary>
  /// Represents a span of a cell's text, and Count, Font and Text all refer to that span only.
  /// IExcelCharacterFormat exposes the Text and Font of such a span.
  /// </summary>
  [ComImport, TypeIdentifier, InterfaceType((short) 2), Guid("00020878-0000-0000-C000-000000000046")]
  public interface Characters
  {
    /// <summary>
    /// Marshaled as IDispatch and so typed object, it must be cast or called late-bound.
    /// </summary>
    [DispId(0x96)]
    object Parent
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x96)]
      [return: MarshalAs(UnmanagedType.IDispatch)]
      get;
    }
    /// <summary>
    /// Read-only, it holds the number of characters in the span.
    /// </summary>
    [DispId(0x76)]
    int Count
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x76)]
      get;
    }
    /// <summary>
    /// Formats only the span, so changes here leave the rest of the cell's text alone.
    /// </summary>
    [DispId(0x92)]
    Microsoft.Office.Interop.Excel.Font Font
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x92)]
      [return: MarshalAs(UnmanagedType.Interface)]
      get;
    }
    [DispId(0x8a)]
    string Text
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x8a)]
      [return: MarshalAs(UnmanagedType.BStr)]
      get;
      // Writing replaces the characters covered by the span with the new text.
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x8a)]
      [param: In, MarshalAs(UnmanagedType.BStr)]
      set;
    }
  }

  [ComImport, InterfaceType((short) 2), Guid("0002084D-0000-0000-C000-000000000046"), TypeIdentifier]
  public partial interface Font
  {
    /// <summary>
    /// Font's Color also uses DispId 99, and IExcelFontFormat exposes it as double?.
    /// </summary>
    [DispId(99)]
    object Color
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(99)]
      [return: MarshalAs(UnmanagedType.Struct)]
      get;
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(99)]
      [param: In, MarshalAs(UnmanagedType.Struct)]
      set;
    }
    /// <summary>
    /// Holds the font's palette index, which IExcelFontFormat maps to int?.
    /// </summary>
    [DispId(0x61)]
    object ColorIndex
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x61)]
      [return: MarshalAs(UnmanagedType.Struct)]
      get;
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x61)]
      [param: In, MarshalAs(UnmanagedType.Struct)]
      set;
    }
    /// <summary>
    /// Excel takes a style name as text here, while IExcelFontFormat keeps it as object without
    /// converting.
    /// </summary>
    [DispId(0xb1)]
    object FontStyle
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0xb1)]
      [return: MarshalAs(UnmanagedType.Struct)]
      get;
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0xb1)]
      [param: In, MarshalAs(UnmanagedType.Struct)]
      set;
    }
    /// <summary>
    /// Name is a VARIANT here but a string in IExcelFontFormat, so the value must be converted
    /// between the two.
    /// </summary>
    [DispId(0x6e)]
    object Name
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6e)]
      [return: MarshalAs(UnmanagedType.Struct)]
      get;
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6e)]
      [param: In, MarshalAs(UnmanagedType.Struct)]
      set;
    }
    /// <summary>
    /// Gives the point size as a VARIANT, which IExcelFontFormat carries as double?.
    /// </summary>
    [DispId(0x68)]
    object Size
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68)]
      [return: MarshalAs(UnmanagedType.Struct)]
      get;
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x68)]
      [param: In, MarshalAs(UnmanagedType.Struct)]
      set;
    }
    /// <summary>
    /// Strikethrough, Subscript and Superscript each come back as a boxed bool, or null when a
    /// range mixes settings.
    /// </summary>
    [DispId(0x69)]
    object Strikethrough
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x69)]
      [return: MarshalAs(UnmanagedType.Struct)]
      get;
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x69)]
      [param: In, MarshalAs(UnmanagedType.Struct)]
      set;
    }
    /// <summary>
    /// Subscript (0xb3) and Superscript (0xb2) sit next to each other, so mixing up the ids swaps
    /// which effect is applied.
    /// </summary>
    [DispId(0xb3)]
    object Subscript
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0xb3)]
      [return: MarshalAs(UnmanagedType.Struct)]
      get;
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0xb3)]
      [param: In, MarshalAs(UnmanagedType.Struct)]
      set;
    }
    [DispId(0xb2)]
    object Superscript
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0xb2)]
      [return: MarshalAs(UnmanagedType.Struct)]
      get;
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0xb2)]
      [param: In, MarshalAs(UnmanagedType.Struct)]
      set;
    }
    /// <summary>
    /// Holds an underline style code, not a flag, and IExcelFontFormat exposes it as int?.
    /// </summary>
    [DispId(0x6a)]
    object Underline
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6a)]
      [return: MarshalAs(UnmanagedType.Struct)]
      get;
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x6a)]
      [param: In, MarshalAs(UnmanagedType.Struct)]
      set;
    }
  }

  [ComImport, Guid("00020870-0000-0000-C000-000000000046"), InterfaceType((short) 2), TypeIdentifier]
  public partial interface Interior
  {
    /// <summary>
    /// The cell fill colour, again under DispId 99, which IExcelInteriorColorFormat exposes as
    /// double?.
    /// </summary>
    [DispId(99)]
    object Color
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(99)]
      [return: MarshalAs(UnmanagedType.Struct)]
      get;
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(99)]
      [param: In, MarshalAs(UnmanagedType.Struct)]
      set;
    }
    /// <summary>
    /// Holds the fill's palette index, which IExcelInteriorColorFormat maps to int?.
    /// </summary>
    [DispId(0x61)]
    object ColorIndex
    {
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x61)]
      [return: MarshalAs(UnmanagedType.Struct)]
      get;
      // Setting the index also changes what Color reports, since both describe the same fill.
      [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime), DispId(0x61)]
      [param: In, MarshalAs(UnmanagedType.Struct)]
      set;
    }
  }


}
