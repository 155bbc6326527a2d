/*
 * Static and extension helpers used across the program. They convert between OLE color integers,
 * System.Drawing colors and WPF brushes, probe properties and methods late-bound through
 * reflection, and parse typed XML element text. They also marshal structs to and from bytes and
 * wrap Excel interop lookups that turn failures into null or false, along with small string,
 * nullable and dispatcher helpers. The class keeps no state; a few helpers build on others, such
 * as ToBrush on ToHexString and the name lookups on TryGetName. Several helpers catch failures and
 * either log them through Logger or drop them, then return a fallback value.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Xml.Linq;
using EvtaTra;
using QuavoTec;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using Microsoft.Office.Interop.Excel;
using Microsoft.VisualBasic;
using DMUtilities;
using Globals = DMUtilities.Globals;

namespace EvtaTra.Utilities.ExtensionMethods;

public static class TypeExtensions
{
	/// <summary>
	/// Any value other than Ascending becomes Ascending.
	/// </summary>
	public static ListSortDirection Reverse(this ListSortDirection direction)
	{
		return direction == ListSortDirection.Ascending ? ListSortDirection.Descending : ListSortDirection.Ascending;
	}

	/// <summary>
	/// The int is read as an OLE color, with red in the low byte: 255 (0x0000FF) gives red. FromRgb
	/// makes the brush opaque.
	/// </summary>
	public static System.Windows.Media.SolidColorBrush ToSolidColorBrush(this int color)
	{
		var vbColor = System.Drawing.ColorTranslator.FromOle(Convert.ToInt32(color));
		return new System.Windows.Media.SolidColorBrush(
			System.Windows.Media.Color.FromRgb(Convert.ToByte(vbColor.R), 
				Convert.ToByte(vbColor.G), 
				Convert.ToByte(vbColor.B)
			)
		);
	}

	/// <summary>
	/// Convert.ToInt32 throws OverflowException for a long outside the int range.
	/// </summary>
	public static System.Windows.Media.SolidColorBrush ToSolidColorBrush(this long color)
	{
		return ToSolidColorBrush(Convert.ToInt32(color));
	}

	/// <summary>
	/// ToOle packs the color as red | green&lt;&lt;8 | blue&lt;&lt;16, and alpha is lost: opaque
	/// red and translucent red both give 255.
	/// </summary>
	public static int ToVbColor(this System.Windows.Media.SolidColorBrush brush)
	{
		return System.Drawing.ColorTranslator.ToOle(
			System.Drawing.Color.FromArgb(
				brush.Color.A,
				brush.Color.R, 
				brush.Color.G,
				brush.Color.B
			)
		);
	}

	/// <summary>
	/// The cast throws InvalidCastException for any brush that is not a SolidColorBrush, such as a
	/// gradient.
	/// </summary>
	public static int ToVbColor(this System.Windows.Media.Brush brush)
	{
		return ((System.Windows.Media.SolidColorBrush) brush).ToVbColor();
	}
        
	/// <summary>
	/// A system color, such as one from SystemColors, can come back as a system color code rather
	/// than a plain RGB value.
	/// </summary>
	public static int ToVbColor(this System.Drawing.Color color)
	{
		return System.Drawing.ColorTranslator.ToOle(color);
	}

	/// <summary>
	/// Alpha is dropped: Color.FromArgb(10, 255, 128) gives "#0AFF80".
	/// </summary>
	public static string ToHexString(this System.Drawing.Color color)
	{
		return $"#{color.R:X2}{color.G:X2}{color.B:X2}";
	}

	/// <summary>
	/// The color goes through the hex string, so the brush is opaque whatever the source alpha.
	/// </summary>
	public static System.Windows.Media.Brush ToBrush(this System.Drawing.Color color)
	{
		var htmlValue = ToHexString(color);
		var bc = new System.Windows.Media.BrushConverter();
		return (System.Windows.Media.Brush) bc.ConvertFromString(htmlValue);
	}

	public static bool IsNull(this object obj)
	{
		return obj == null;
	}

	/// <summary>
	/// Null text throws; empty text gives a one-element array that holds only the terminating zero
	/// char.
	/// </summary>
	public static char[] ToNullEndedCharArray(this string text)
	{
		var buffer = new char[text.Length + 1]; // Extra because this also end with chr(0)
		Array.Copy(text.ToCharArray(), buffer, text.Length);
		buffer[text.Length] = (char) 0;
		return buffer;
	}

	public static int Length<T>(this IList<T> list)
	{
		return list.Count;
	}

	/// <summary>
	/// Null and empty input both return null rather than an empty array. Otherwise the result is a
	/// shallow copy whose elements are the same references as the source's.
	/// </summary>
	public static T[] CopyArray<T>(T[] source)
	{
		if(source is null || source.Length == 0)
			return null;

		var copy = new T[source.Length];
		Array.Copy(source, copy, source.Length);
		return copy;
	}

	/// <summary>
	/// FirstWindowHandle uses this to read Hwnd. An unknown name throws from InvokeMember, and an
	/// exception from the getter arrives wrapped in TargetInvocationException.
	/// </summary>
	public static object GetProperty(this object obj, string sProperty)
	{
		return obj.GetType().InvokeMember(sProperty, BindingFlags.GetProperty, null, obj, null);
	}

	/// <summary>
	/// These conversion helpers only forward to WindowsUnitConverter.
	/// </summary>
	public static float TwipsPerPixelX()
	{
		return WindowsUnitConverter.TwipsPerPixelX();
	}

	public static float TwipsPerPixelY()
	{
		return WindowsUnitConverter.TwipsPerPixelY();
	}

	public static double TwipsToPixelsY(double twips)
	{
		return WindowsUnitConverter.TwipsToPixelsY(twips);
	}

	public static double TwipsToPixelsX(double twips)
	{
		return WindowsUnitConverter.TwipsToPixelsX(twips);
	}

	public static double PixelsToTwipsY(double pixels)
	{
		return WindowsUnitConverter.PixelsToTwipsY(pixels);
	}

	public static double PixelsToTwipsX(double pixels)
	{
		return WindowsUnitConverter.PixelsToTwipsX(pixels);
	}

	public static double LogicalUnitToPixelsX(double lunit)
	{
		return WindowsUnitConverter.LogicalUnitToPixelsX(lunit);
	}
        
	public static double LogicalUnitToPixelsY(double lunit)
	{
		return WindowsUnitConverter.LogicalUnitToPixelsY(lunit);
	}
        
	public static double PixelsToLogicalUnitX(double pixels)
	{
		return WindowsUnitConverter.PixelsToLogicalUnitX(pixels);
	}

	public static double PixelsToLogicalUnitY(double pixels)
	{
		return WindowsUnitConverter.PixelsToLogicalUnitY(pixels);
	}

	/// <summary>
	/// Information.TypeName gives Visual Basic style names, for example "Integer" for an int and
	/// "Nothing" for null.
	/// </summary>
	public static string GetTypeName(this object target)
	{
		return Information.TypeName(target);
	}

	/// <summary>
	/// Converts the element text to the CLR type named by its dt attribute, so callers get a boxed
	/// int, DateTime or byte[] instead of a string.
	/// </summary>
	public static object NodeTypedValue(this XElement element)
	{
		if(element is null)
			return null;

		// These are declared outside the try so the catch can log them and return the raw text.
		string value = "";
		string dtType = "";

		try
		{
			value = element.Value;
			// Empty text returns an empty string before the type label is read, so it never
			// reaches a parser.
			if(string.IsNullOrEmpty(value))
				return "";
			var attr = element.Attribute(XName.Get("dt", "dt"));
			// A missing or empty type label returns the raw text unchanged.
			if(attr is null)
				return element.Value;
			dtType = attr.Value;
			if(string.IsNullOrEmpty(dtType))
				return element.Value;

			// Each type name has its own label, so "i4" and "int", or "r8" and "float", parse alike.
			switch (dtType.ToLower())
			{
				// The label is lowercased before matching, so "I4" and "i4" both parse as int.
				case "string":
				case "number":
				case "uuid":
					return value;
				case "int":
				case "i4":
					// int.Parse and DateTime.Parse follow the current culture. The fixed.14.4, r4
					// and r8 cases use the invariant culture, so "1.5" reads as 1.5 whatever the
					// user's settings.
					return int.Parse(value);
				case "fixed.14.4":
					return decimal.Parse(value, System.Globalization.CultureInfo.InvariantCulture);
				case "date":
				case "time":
				case "time.tz":
				case "datetime":
				case "datetime.tz":
					return DateTime.Parse(value);
				// Both i1 and byte produce a signed sbyte (-128 to 127); only ui1 produces an
				// unsigned byte.
				case "i1":
				case "byte":
					return sbyte.Parse(value);
				case "i2":
					return short.Parse(value);
				case "ui1":
					return byte.Parse(value);
				case "ui2":
					return Convert.ToUInt16(value);
				case "ui4":
					return uint.Parse(value);
				case "r4":
					return Convert.ToSingle(value, System.Globalization.CultureInfo.InvariantCulture);
				case "r8":
				case "float":
					return Convert.ToDouble(value, System.Globalization.CultureInfo.InvariantCulture);
				case "bin.hex":
					// Hex text is read two digits per byte: "0AFF" becomes {0x0A, 0xFF}.
					return StringToByteArray(value);
				case "bin.base64":
					return Convert.FromBase64String(value);
				default:
					return element.Value;
			}
		}
		catch (Exception ex)
		{
			// A parse failure, such as "abc" labelled i4, is logged and the raw text is returned.
			Logger.LogError($"Failed to parse {value} to type {dtType}. Returning string value: {value}", ex);
			return value;
		}
	}

	/// <summary>
	/// Parses each two-character slice at an even offset as base 16, so the input must be whole hex
	/// pairs with no prefix or separators.
	/// </summary>
	public static byte[] StringToByteArray(string hex)
	{
		return Enumerable.Range(0, hex.Length)
			.Where(x => x % 2 == 0)
			.Select(x => Convert.ToByte(hex.Substring(x, 2), 16))
			.ToArray();
	}

	/// <summary>
	/// Returns true if the sMethodName can be invoked against the object.
	/// </summary>
	public static bool HasMethod(this object target, string methodName)
	{
		// Finds only public methods, matching the name exactly.
		return target.GetType().GetMethod(methodName) != null;
	}

	[DebuggerStepThrough]
	public static bool HasProperty(this object target, string propertyName)
	{
		try
		{
			// Returns true only when the getter runs and returns non-null. A null value, a missing
			// property and a throwing getter all give false.
			return target.GetType().InvokeMember(propertyName, BindingFlags.GetProperty, null, target, null) != null;
		}
		catch
		{
			//never mind
		}
		return false;
	}

	/// <summary>
	/// Copies the first SizeOf(T) bytes into a temporary unmanaged block and marshals it to a T.
	/// bytes must hold at least that many, and any extra bytes are ignored. The finally frees the
	/// block even if copying fails.
	/// </summary>
	public static T FromByteArray<T>(byte[] bytes) where T : struct
	{
		IntPtr ptr = IntPtr.Zero;
		try
		{
			int size = Marshal.SizeOf(typeof(T));
			ptr = Marshal.AllocHGlobal(size);

			Marshal.Copy(bytes, 0, ptr, size);

			return (T) Marshal.PtrToStructure(ptr, typeof(T));
		}
		finally
		{
			if(ptr != IntPtr.Zero)
				Marshal.FreeHGlobal(ptr);
		}
	}

	/// <summary>
	/// Works in the opposite direction to FromByteArray: lays T out in unmanaged memory and copies
	/// exactly SizeOf(T) bytes into a new array.
	/// </summary>
	public static byte[] ToByteArray<T>(T obj) where T : struct
	{
		IntPtr ptr = IntPtr.Zero;
		try
		{
			int size = Marshal.SizeOf(typeof(T));
			ptr = Marshal.AllocHGlobal(size);
			// The false flag leaves the freshly allocated memory alone before writing the structure.
			Marshal.StructureToPtr(obj, ptr, false);
			byte[] bytes = new byte[size];
			Marshal.Copy(ptr, bytes, 0, size);
			return bytes;
		}
		finally
		{
			if(ptr != IntPtr.Zero)
				Marshal.FreeHGlobal(ptr);
		}
	}

	/// <summary>
	/// Writes the part of a zero-based string matrix from (startingRow, startingColumn) onward as
	/// formulas, with that corner placed at the range's top-left cell.
	/// </summary>
	public static void SetFormulaWithArray(this Microsoft.Office.Interop.Excel.Range targetRange, string[,] array,
		int startingRow, int startingColumn)
	{
		if(array is null || array.Length == 0)
			return;

		int uBound1 = array.GetUpperBound(0) + 1;
		int uBound2 = array.GetUpperBound(1) + 1;
		// Cells is one-based, hence the +1. With startingRow 1 and startingColumn 2, array[1,2]
		// goes to Cells[1,1] and array[2,3] goes to Cells[2,2].
		for(int i = startingRow; i < uBound1; i++)
		{
			for(int j = startingColumn; j < uBound2; j++)
			{
				// Cells returns object, so this check skips any value that is not a Range.
				if(targetRange.Cells[i - startingRow + 1, j - startingColumn + 1] is Microsoft.Office.Interop.Excel.Range
					theRange)
					theRange.Formula = array[i, j];
			}
		}
	}
        
	public static bool IsOnActiveWorkbook(this Microsoft.Office.Interop.Excel.Range range)
	{
		// For a reference type, default is null, so a null range gives false.
		if (range == default)
			return false;

		try
		{
			// Any failure while resolving either workbook is logged and reported as false.
			return range.GetParentWb() == Globals.ExcelApplication.ActiveWorkbook;
		}
		catch (Exception ex)
		{
			Logger.LogError(ex);
		}

		return false;
	}

	/// <summary>
	/// Both ranges are required; a null argument throws before any worksheet is read.
	/// </summary>
	public static bool OnSameWorksheetAs(this Microsoft.Office.Interop.Excel.Range range1, Microsoft.Office.Interop.Excel.Range range2)
	{
		if(range1 is null)
		{
			throw new ArgumentNullException(nameof(range1));
		}

		if(range2 is null)
		{
			throw new ArgumentNullException(nameof(range2));
		}

		return range1.Worksheet.IsSameWorksheetAs(range2.Worksheet);
	}

	public static bool IsSameWorksheetAs(this Microsoft.Office.Interop.Excel.Worksheet worksheet1, Microsoft.Office.Interop.Excel.Worksheet worksheet2)
	{
		if(worksheet1 is null)
		{
			throw new ArgumentNullException(nameof(worksheet1));
		}

		if(worksheet2 is null)
		{
			throw new ArgumentNullException(nameof(worksheet2));
		}

		// Compares the object identity of the two worksheet objects, not their names.
		return ReferenceEquals(worksheet1, worksheet2);
	}

	/// <summary>
	/// Copies from sourceStartingIndex to the end: 5 items from index 2 give 3 elements, and an
	/// index equal to Count gives an empty array.
	/// </summary>
	public static T[] CopyArray<T>(this IList<T> source, int sourceStartingIndex)
	{
		var newArray = new T[source.Count - sourceStartingIndex];
		for(int i = sourceStartingIndex; i < source.Count; i++)
			newArray[i - sourceStartingIndex] = source[i];
            
		return newArray;
	}

	public static void RefreshFormulaBar(this Microsoft.Office.Interop.Excel.Application excelApp)
	{
		if(excelApp == null)
		{
			throw new ArgumentNullException(nameof(excelApp));
		}

		// Hiding and then showing the bar leaves it shown, whatever its earlier state.
		excelApp.DisplayFormulaBar = false;
		excelApp.DisplayFormulaBar = true;
	}

	public static bool Exists(this Microsoft.Office.Interop.Excel.Names namesCollection, string name)
	{
		// Shares TryGetName's handling of a null collection and an empty name.
		return namesCollection.TryGetName(name) != null;
	}

	public static Range TryGetRange(this Microsoft.Office.Interop.Excel.Names namesCollection, string name)
	{
		try
		{
			// A missing name gives null from TryGetName, and TryGetRange(Name) turns that into
			// null as well.
			return namesCollection.TryGetName(name).TryGetRange();
		}
		catch
		{

			//never mind
		}
		return null;
	}

	[DebuggerStepThrough]
	public static Range TryGetRange(this Microsoft.Office.Interop.Excel.Name nameObject)
	{
		try
		{
			// Reading RefersToRange can throw, for example for a name that does not refer to
			// cells; such failures become null.
			return nameObject?.RefersToRange;
		}
		catch
		{
			//never mind
		}
		return null;
	}

	public static void DeleteIfExists(this Microsoft.Office.Interop.Excel.Names namesCollection, string name)
	{
		try
		{
			var nameObject = namesCollection.TryGetName(name);
			// A missing name does nothing, and delete errors are swallowed.
			nameObject?.Delete();
		}
		catch
		{

			//never mind
		}
	}

	[DebuggerStepThrough]
	public static Microsoft.Office.Interop.Excel.Name TryGetName(this Microsoft.Office.Interop.Excel.Names namesCollection, string name)
	{

		// Returns null without calling into Excel.
		if(namesCollection is null || string.IsNullOrEmpty(name))
			return null;

		try
		{
			// A name that cannot be found throws here, and the catch turns that into null.
			return namesCollection._Default(name);
		}
		catch
		{
			// never mind
		}

		return null;
	}

	[DebuggerStepThrough]
	public static Range TryGetRangeFromName(this Microsoft.Office.Interop.Excel.Worksheet worksheet, string name)
	{
		try
		{
			// The Range indexer accepts a defined name or an address such as A1; any lookup error
			// returns null.
			return ((Microsoft.Office.Interop.Excel._Worksheet) worksheet).Range[name];
		}
		catch (Exception)
		{
			//never mind
		}
		return null;
	}

	[DebuggerStepThrough]
	public static bool HasWorkbookWithName(this Microsoft.Office.Interop.Excel.Workbooks workbooks, string name)
	{
		if (workbooks is null)
			return false;
            
		try
		{
			// The indexer throws for a missing name, and the catch turns that into false.
			return workbooks[name] != null;
		}
		catch (Exception)
		{
			// Index not found
			return false;
		}
	}

	public static IntPtr FirstWindowHandle(this Microsoft.Office.Interop.Excel.Workbook workbook)
	{
		var handle = IntPtr.Zero;
		// A null workbook yields IntPtr.Zero.
		if(workbook is object)
		{
			try
			{
				// Excel collections are one-based, so [1] is the first window. Hwnd is read
				// late-bound and widened through long to fit IntPtr.
				Window win = workbook.Windows[1] as Window;
				handle =  new IntPtr(Convert.ToInt64(win.GetProperty("Hwnd")));
			}
			catch(Exception ex)
			{
				Logger.LogError(ex);
			}
		}

		return handle;
	}

	public static bool TryBringToForeground(this Microsoft.Office.Interop.Excel.Workbook workbook)
	{
		try
		{
			// This throws inside the try, so a null workbook is logged and reported as false.
			if(workbook is null)
				throw new ArgumentNullException(nameof(workbook));
				
			var handle = workbook.FirstWindowHandle();
			// Without a window handle the method returns false without trying to bring anything
			// forward.
			if(handle != IntPtr.Zero)
				return Win.SetForegroundWindow(handle);
		}
		catch (Exception ex)
		{
			Logger.LogError("Unable to set workbook to foreground", ex);
		}

		return false;
	}

	public static object GetOfficeAddin(object addin)
	{
		// Reads the public Object property of the add-in late-bound.
		return addin.GetType().InvokeMember("Object", BindingFlags.GetProperty | BindingFlags.Public, null,
			addin, null);

	}

	/// <summary>
	/// Unboxes directly, so source must box exactly a T: a boxed int with T as long throws
	/// InvalidCastException.
	/// </summary>
	public static Nullable<T> ParseToNullable<T>(object source) where T : struct
	{
		if (source == null)
		{
			return null;
		}
		else
		{
			return (T)source;
		}
	}

	/// <summary>
	/// Two empty values are equal and one empty value is unequal; otherwise the values are
	/// compared, so 5 and 5 give true.
	/// </summary>
	public static bool AreNullableEqual<T>(Nullable<T> a, Nullable<T> b) where T : struct
	{
		if (!a.HasValue && !b.HasValue)
		{
			return true;
		}

		if (a.HasValue)
		{
			// An empty b boxes to null, so a value compared against empty gives false.
			return a.Equals(b);
		}

		return false;
	}

	public static bool AreNullableEqual(object a, object b)
	{
		if (a == null && b == null)
		{
			return true;
		}
		else if (a != null)
		{
			// Uses a's own Equals, so a boxed int 1 and a boxed long 1 are unequal.
			return a.Equals(b);
		}
		else
		{
			return false;
		}
	}

	public static void AssertNullableEqual(this object a, object b)
	{
	}

	public static void AssertNullableEqual<T>(this Nullable<T> a, Nullable<T> b) where T : struct
	{
	}

	/// <summary>
	/// Enum.ToObject does not check that value names a defined member, so 42 succeeds for any enum
	/// T. A non-enum T fails and returns false with default(T).
	/// </summary>
	public static bool TryParseEnumIndex<T>(int value, out T result)
	{
		try
		{
			result = (T)Enum.ToObject(typeof(T), value);
			return true;
		}
		catch (Exception ex)
		{
			result = default(T);
			return false;
		}
	}

	/// <summary>
	/// Reads from a one-based Visual Basic Collection. A null collection, an int index above Count
	/// or an unknown string key gives null.
	/// </summary>
	public static object SafeGetItem(this Collection collection, object index)
	{
		if (collection == null)
		{
			Logger.LogError("Trying to get an item when the source collection is null.", 4);
			return null;
		}
		if (index is int intIndex)
		{
			var count = collection.Count;
			// Count itself is the last valid one-based index, so only larger values are rejected
			// here.
			if (intIndex > count)
			{
				Logger.LogError("Requested index exceeds max collection index", 5);
				Logger.LogError($"Requested index ({intIndex}) exceeds max collection index ({count})");
				return null;
			}

			return collection[intIndex];
		}

		if (index is string strIndex)
		{
			// The key is checked first because indexing a missing key throws.
			if (!collection.Contains(strIndex))
				return null;

			return collection[strIndex];
		}

		// Any other index type goes straight to the indexer.
		return collection[index];
	}

	public static string ToFormattedString(this System.Windows.Forms.KeyEventArgs e)
	{
		// Gives, for example, "Key: A, Ctrl: True, Alt: False, Shift: False".
		return $"Key: {e.KeyCode}, Ctrl: {e.Control}, Alt: {e.Alt}, Shift: {e.Shift}";
	}

	public static string ToFormattedString(this System.Windows.Input.KeyEventArgs e)
	{
		// Each modifier is read live from the keyboard device, and either the left or the right
		// key counts as down.
		return $"Key: {e.Key}, Ctrl: {(e.KeyboardDevice.IsKeyDown(System.Windows.Input.Key.LeftCtrl) || e.KeyboardDevice.IsKeyDown(System.Windows.Input.Key.RightCtrl))}, Alt: {(e.KeyboardDevice.IsKeyDown(System.Windows.Input.Key.LeftAlt) || e.KeyboardDevice.IsKeyDown(System.Windows.Input.Key.RightAlt))}, Shift: {(e.KeyboardDevice.IsKeyDown(System.Windows.Input.Key.LeftShift) || e.KeyboardDevice.IsKeyDown(System.Windows.Input.Key.RightShift))}";
	}

	public static bool IsNullOrDbNull(object obj)
	{
		// True for null and for DBNull.Value.
		return obj == null || Information.IsDBNull(obj);
	}
		
	/// <summary>
	/// Rescans from the start after each removal, so text that joins into a new match is removed
	/// too: "aAbB" minus "ab" becomes "aB" and then "".
	/// </summary>
	public static string RemoveAllIgnoringCase(this string source, string subStringToRemove)
	{
		// With an empty substring, IndexOf returns 0 every time, so nothing is removed.
		var j = source.IndexOf(subStringToRemove, StringComparison.OrdinalIgnoreCase);
		var result = source;
		while(j >= 0 && subStringToRemove.Length > 0)
		{
			result = result.Remove(j, subStringToRemove.Length);
			j = result.IndexOf(subStringToRemove, StringComparison.OrdinalIgnoreCase);
		}
		return result;
	}

	public static bool ContainsIgnoringCase(this string source, string content)
	{
		// Empty content returns true because IndexOf finds an empty string at 0; a null source or
		// null content throws.
		return source.IndexOf(content, StringComparison.OrdinalIgnoreCase) >= 0;
	}

	/// <summary>
	/// The listed numeric types and bool use the invariant culture, so 1.5 gives "1.5" even where
	/// the decimal separator is a comma. Null gives null, and other types such as decimal use their
	/// own ToString.
	/// </summary>
	public static string ToStringUsingInvariantCulture(this object source)
	{
		if (source is null)
		{
			return null;
		}
			
		if (source is double dblSource)
		{
			return dblSource.ToString(System.Globalization.CultureInfo.InvariantCulture);
		}
			
		if (source is float fltSource)
		{
			return fltSource.ToString(System.Globalization.CultureInfo.InvariantCulture);
		}
			
		if (source is long lngSource)
		{
			return lngSource.ToString(System.Globalization.CultureInfo.InvariantCulture);
		}
			
		if (source is short shortSource)
		{
			return shortSource.ToString(System.Globalization.CultureInfo.InvariantCulture);
		}

		if (source is int intSource)
		{
			return intSource.ToString(System.Globalization.CultureInfo.InvariantCulture);
		}

		if (source is ulong uLongSource)
		{
			return uLongSource.ToString(System.Globalization.CultureInfo.InvariantCulture);
		}
			
		if (source is ushort uShortSource)
		{
			return uShortSource.ToString(System.Globalization.CultureInfo.InvariantCulture);
		}
		if (source is uint uIntSource)
		{
			return uIntSource.ToString(System.Globalization.CultureInfo.InvariantCulture);
		}
		if (source is bool boolSource)
		{
			return boolSource.ToString(System.Globalization.CultureInfo.InvariantCulture);
		}

		return source.ToString();
	}

	/// <summary>
	/// Shortens a name and adds '...' to the end if it exceeds the max amount
	/// </summary>
	/// <param name="text">Text to modify</param>
	/// <param name="maxCharacters">The amount of character until the '...' is added</param>
	/// <returns></returns>
	public static string ShortenTextFormatting(this string text, int maxCharacters)
	{
		try
		{
			// Longer text is cut to maxCharacters and "..." is added: ("abcdef", 3) gives
			// "abc...".
			if (text.Length <= maxCharacters)
				return text;

			return text.Substring(0, maxCharacters) + "...";
		}
		catch (Exception ex)
		{
			// Null text or a negative maxCharacters throws inside the try; the error is logged and
			// the input is returned unchanged.
			Logger.LogError(ex);
			return text;
		}
	}

	public static void SafeInvoke(this System.Windows.Threading.Dispatcher dispatcher, Action action)
	{
		try
		{
			// A null dispatcher skips the action without any notice.
			if (dispatcher is not null)
			{
				// Runs synchronously on the dispatcher's thread. The inner SafeInvoke logs
				// exceptions from the action, and the outer catch logs failures of Invoke itself.
				dispatcher.Invoke(() => SafeInvoke(action));
			}
		}
		catch (Exception e)
		{
			Logger.LogError(e);
		}
	}

	public static void SafeInvoke(this Action action)
	{
		try
		{
			// A null action throws here and is logged like any other exception.
			action();
		}
		catch (Exception e)
		{
			Logger.LogError(e);
		}
	}

	public static bool IsReadOnly(string path)
	{
		try
		{
			// A path that makes FileInfo throw is reported as not read-only.
			var fileInfo = new FileInfo(path);
			return fileInfo.IsReadOnly;
		}
		catch (Exception)
		{
			return false;
		}
	}
}
