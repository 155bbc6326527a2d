using EvtaTra.Utilities;
using DMUtilities;
using Microsoft.Office.Interop.PowerPoint;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;

public static class GlobalExtensions
{
    /// <summary>
    /// Convert.ToInt32 rounds half to even, so 2.5 gives 2 and 3.5 gives 4. It throws
    /// OverflowException outside the int range.
    /// </summary>
    public static int ToInt(this float f)
    {
        return Convert.ToInt32(f);
    }

    public static int ToInt(this double d)
    {
        return Convert.ToInt32(d);
    }

    public static string ToHexString(this int i)
    {
        // Always eight uppercase hex digits. Negative values show their two's-complement form, so
        // -1 gives "FFFFFFFF".
        return i.ToString("X8");
    }

    // Converts WPF KeyEventArgs to a WinForms KeyEventArgs with the same event properties
    public static System.Windows.Forms.KeyEventArgs ToWinFormVersion(this System.Windows.Input.KeyEventArgs e)
    {
        bool isCtrlDown = e.KeyboardDevice.IsKeyDown(Key.LeftCtrl) || e.KeyboardDevice.IsKeyDown(Key.RightCtrl);
        bool isAltDown = e.KeyboardDevice.IsKeyDown(Key.LeftAlt) || e.KeyboardDevice.IsKeyDown(Key.RightAlt);
        bool isShiftDown = e.KeyboardDevice.IsKeyDown(Key.LeftShift) || e.KeyboardDevice.IsKeyDown(Key.RightShift);

        // we know that our Key maps 1:1
        System.Windows.Forms.Keys key = (System.Windows.Forms.Keys)KeyInterop.VirtualKeyFromKey(e.Key == Key.System ? e.SystemKey : e.Key);

        // Modifiers are read from the live keyboard state rather than from the event, and are
        // OR-ed onto the virtual-key code as WinForms modifier flags.
        if (isCtrlDown)
        {
            key |= System.Windows.Forms.Keys.Control; // append control
        }
        if (isAltDown)
        {
            key |= System.Windows.Forms.Keys.Alt; // append alt
        }
        if (isShiftDown)
        {
            key |= System.Windows.Forms.Keys.Shift; // append shift
        }
        return new System.Windows.Forms.KeyEventArgs(key);
    }

    private const double FloatNumberComparingTolerance = 0.00000001;

    public static bool IsAlmostEqual(this double a, double b, double tolerance = FloatNumberComparingTolerance)
    {
        // The comparison is strict, so a difference exactly equal to the tolerance is not
        // considered equal.
        return Math.Abs(a - b) < tolerance;
    }

    public static void HideTaskbarIconAndMinMaxWindowButtons(this Window w)
    {
            const int GWL_STYLE = -16;              // Set the Style of the window
            const long WS_MAXIMIZEBOX = 0x10000L;   // Generate WS_MAXIMIZEBOX Code
            const long WS_MINIMIZEBOX = 0x20000L;   // Generate WS_MINIMIZEBOX Code

        // Failures are logged and swallowed, so the window stays usable with its buttons visible.
        try
        {
            w.ShowInTaskbar = false;
            IntPtr WPFWindow = new WindowInteropHelper(w).Handle;
            // Clears only the maximize and minimize bits of the current style, leaving every other
            // style bit as it was. The handle is zero until the window has been created, so call
            // this after the window is shown or sourced.
            IntPtr ptrStyle = (IntPtr)((long)Win.GetWindowLongPtr(WPFWindow, GWL_STYLE) & ~WS_MAXIMIZEBOX & ~WS_MINIMIZEBOX);
            Win.SetWindowLongPtr(WPFWindow, GWL_STYLE, ptrStyle);
        }
        catch (Exception ex)
        {
            Logger.LogError("An error occured while trying to hide the Minimum and Maximum buttons", ex);
        }
    }

    public static void Initialize(this SaveFileDialog dialog, SaveDialogInfo dialogInfo)
    {
        dialog.FileName = dialogInfo.Filename;
        dialog.InitialDirectory = dialogInfo.Directory;
        dialog.Filter = dialogInfo.Filter;
        dialog.DefaultExt = dialogInfo.Extension;
        dialog.Title = dialogInfo.Title;
    }

    /// <summary>
    /// Throws ArgumentOutOfRangeException for a negative count. Descending order yields
    /// start+count-1 down to start.
    /// </summary>
    public static IEnumerable<int> Range(int start, int count, ListSortDirection direction)
    {
        var range = Enumerable.Range(start, count);

        if (direction == ListSortDirection.Descending)
            range = range?.Reverse();

        return range;
    }

    /// <summary>
    /// Generates a list of the method calls (1 call per entry) retrieved from exception's stack trace
    /// </summary>
    public static List<String> StackTraceAsList(this Exception ex)
    {
        var callsFound = new List<String>();
        if (ex == null || ex.StackTrace == null)
        {
            return callsFound;
        }

        // Stack trace consists of entries, such as this:
        // at DMUtilities.Services.EmailJobService.SendStartEmail(ProcessMode mode, Dictionary`2 arguments) in 'C:\source\DMUtilities\EmailJobService.cs':line 310
        // We want only the first part before 'in'
        var regex = new Regex(@"\s+([^\s\(]+\([^\)]*\)).*", RegexOptions.IgnoreCase);
        // Splitting on '\n' leaves any '\r' at the end of an entry, and the trailing ".*" absorbs
        // it.
        foreach (var entry in ex.StackTrace.Split('\n'))
        {
            var match = regex.Match(entry);
            if (!String.IsNullOrEmpty(match.Value))
            {
                callsFound.Add(match.Groups[1].ToString());
            }
        }

        return callsFound;
    }

    /// <summary>
    /// Retrieved portion of an exception's stack trace starting at the innermost part.
    /// Returned is a list of entries of the stack containing entries that include method name and parameters
    /// </summary>
    /// <param name="height">Number of entries to retrieve</param>
    public static List<String> GetInnerMostCalls(this Exception ex, int height = 1)
    {
        var stack = StackTraceAsList(ex);

        // A height below 1 returns the whole parsed stack, not an empty list.
        if (stack.Count == 0 || height < 1)
        {
            return stack;
        }

        // Entries are ordered innermost first, so taking from index 0 gives the deepest calls.
        // With 5 entries and height 3, the first 3 are returned.
        int lastItem = Math.Min(stack.Count, height);
        return stack.GetRange(0, lastItem);
    }

    /// <summary>
    /// Returns center x coordinate a shape in points.
    /// Coordinates originate from top left corner of slide.
    /// </summary>
    public static double GetShapeCenterXCoordinate(this Shape shape)
    {
        return shape.Left + shape.Width / 2;
    }

    /// <summary>
    /// Returns center y coordinate a shape in points.
    /// Coordinates originate from top left corner of slide.
    /// </summary>
    public static double GetShapeCenterYCoordinate(this Shape shape)
    {
        return shape.Top + shape.Height / 2;
    }

    public static Table[] Tables(this Slide slide)
    {
        var tables = new List<Table>();
        // Scans shapes in collection order and keeps only those that contain a table.
        foreach (Shape shape in slide.Shapes)
        {
            if (shape.HasTable == Microsoft.Office.Core.MsoTriState.msoTrue)
            {
                tables.Add(shape.Table);
            }
        }

        return tables.ToArray();
    }

    public static Shape[] Shapes(this ShapeRange shapeRange)
    {
        var shapes = new List<Shape>();
        // Office collections are 1-based, so the loop runs from 1 to Count inclusive.
        for (int i = 1; i <= shapeRange.Count; i++)
        {
            shapes.Add(shapeRange[i]);
        }

        return shapes.ToArray();
    }
}
