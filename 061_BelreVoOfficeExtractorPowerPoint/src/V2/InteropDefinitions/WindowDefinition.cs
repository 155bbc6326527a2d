using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using Schema = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using CoreConverter = BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters.WindowEnumConverter;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;

/// <summary>
/// Window class with the purpose of accessing the Window related fields from the presentation office interop and abstract the data via modules.
/// </summary>
[ExcludeFromCodeCoverage]
[InteropDefinition(typeof(Schema.Window), typeof(WindowsQuery))]
public static class WindowDefinition
{
    /// <summary>
    /// Gets whether the window is activated.
    /// </summary>
    /// <param name="w">The Window object</param>
    /// <returns>The value of the window Active</returns>
    public static bool? Active(DocumentWindow w)
    {
        // Only msoTrue counts as active; other tri-state values give false and an unreadable state
        // gives null.
        return SafeAccessor.TryGet(() => w.Active, out var val)
            ? val == MsoTriState.msoTrue
            : null;
    }

    /// <summary>
    /// Gets the window caption as it appears in the title bar or the taskbar.
    /// </summary>
    /// <param name="w"> The Window object</param>
    /// <returns>The value of the window caption</returns>
    public static string? Caption(DocumentWindow w)
    {
        // Unguarded; a failed read throws even though the return type allows null.
        return w.Caption;
    }

    /// <summary>
    /// Gets the window state.
    /// </summary>
    /// <param name="w"> The Window object</param>
    /// <returns>The value of the window state</returns>
    public static WindowState? WindowState(DocumentWindow w)
    {
        // The interop state is converted to the schema enum only after a successful read; failure
        // gives null.
        return SafeAccessor.TryGet(() => w.WindowState, out var val)
            ? CoreConverter.ConvertWindowState(val)
            : null;
    }

    /// <summary>
    /// Gets the width, in points, of the window.
    /// </summary>
    /// <param name="w"> The Window object</param>
    /// <returns>The value of the window width</returns>
    public static float? Width(DocumentWindow w)
    {
        // Width, Height, Top and Left are read without SafeAccessor, so a failure throws rather
        // than giving null.
        return w.Width;
    }

    /// <summary>
    /// Gets the height, in points, of the window.
    /// </summary>
    /// <param name="w"> The Window object</param>
    /// <returns>The value of the window height</returns>
    public static float? Height(DocumentWindow w)
    {
        return w.Height;
    }

    /// <summary>
    /// Gets the top of the window frame relative to the top of the PowerPoint application window.
    /// </summary>
    /// <param name="w"> The Window object</param>
    /// <returns>The value of the window Top value</returns>
    public static float? Top(DocumentWindow w)
    {
        return w.Top;
    }

    /// <summary>
    /// Gets the left edge of the window frame relative to the left edge of the PowerPoint application window.
    /// </summary>
    /// <param name="w"> The Window object</param>
    /// <returns>The value of the window Left value</returns>
    public static float? Left(DocumentWindow w)
    {
        return w.Left;
    }

    /// <summary>
    /// Gets the type of view displayed in the window.
    /// </summary>
    /// <param name="w"> The Window object</param>
    /// <returns>The value of the window View</returns>
    [InteropNavigation(typeof(ViewDefinition))]
    public static View View(DocumentWindow w)
    {
        // Unguarded navigation; a failure reading the view propagates to the caller.
        return w.View;
    }
}
