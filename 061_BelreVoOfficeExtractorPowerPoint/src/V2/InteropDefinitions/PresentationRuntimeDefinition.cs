using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using BelreVo.Utilities.Office.OiRemote.PowerPoint.Helpers;
using Microsoft.Office.Interop.PowerPoint;
using Schema = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;

/// <summary>
/// This class has the purpose of accessing the PresentationRuntime fields from the office interop and abstract the data <see cref="PresentationRuntimeDefinition"/>.
/// </summary>
[ExcludeFromCodeCoverage]
[InteropDefinition(typeof(Schema.PresentationRuntime), typeof(PresentationRuntimeQuery))]
public static class PresentationRuntimeDefinition
{
    /// <summary>
    /// Gets the _GUID_ containing the unique _id_ assigned by the presentation runtime. <para/>
    /// If the data is extracted from task pane or background processing
    /// the _id_ of the presentation will be the same that appears within the active powerpoint application.
    /// In the scenario of command lines and windows services, the _id_ will represent
    /// an isolated _GUID_ that corresponds to the presentation that is being worked locally.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation</param>
    /// <returns>The result of the PresentationRuntime OpenPresentationId command</returns>
    public static string? OpenPresentationId(Presentation p)
    {
        // The same helper backs ExtractedPresentationRefDefinition.OpenPresentationId, so both
        // definitions report the same id for one presentation.
        return OpenPresentationIdHelper.GetOpenPresentationId(p);
    }

    /// <summary>
    /// Gets the file name of the presentation.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation </param>
    /// <returns>The result of the PresentationRuntime Name command</returns>
    public static string? Name(Presentation p)
    {
        // Read directly, so despite the nullable return an interop failure throws rather than
        // returning null.
        return p.Name;
    }

    /// <summary>
    /// Gets the value of TRUE if the presentation has not been modified since its last save.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation </param>
    /// <returns>The result of the PresentationRuntime Saved</returns>
    public static bool? Saved(Presentation p)
    {
        // Only msoTrue maps to true; any other tri-state value gives false, and a failed read
        // gives null instead of false.
        return SafeAccessor.TryGet(() => p.Saved, out var val)
            ? val == Microsoft.Office.Core.MsoTriState.msoTrue
            : null;
    }

    /// <summary>
    /// Gets the value of TRUE if the presentation has been opened as read-only.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation </param>
    /// <returns>The result of the PresentationRuntime ReadOnly</returns>
    public static bool? ReadOnly(Presentation p)
    {
        // Same mapping as Saved: msoTrue is true, other states false, unreadable null.
        return SafeAccessor.TryGet(() => p.ReadOnly, out var val)
            ? val == Microsoft.Office.Core.MsoTriState.msoTrue
            : null;
    }

    /// <summary>
    /// Gets the object that points the application that creates the presentation.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation</param>
    /// <returns>Microsoft.Office.Interop.PowerPoint.Application</returns>
    [InteropNavigation(typeof(ApplicationDefinition))]
    public static Application Application(Presentation p)
    {
        // Navigates from a presentation back up to its application, so a query can reach
        // application fields from any presentation.
        return p.Application;
    }

    /// <summary>
    /// Gets the list of windows in PowerPoint.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation </param>
    /// <returns>Array of Microsoft.Office.Interop.PowerPoint.DocumentWindow* with the result of the Windows</returns>
    [InteropCollection(typeof(WindowDefinition))]
    public static IEnumerable<DocumentWindow> Windows(Presentation p)
    {
        // Windows are read by 1-based index; a missing collection or count yields nothing, and a
        // single unreadable window is skipped.
        if (!SafeAccessor.TryGet<DocumentWindows>(() => p.Windows, out var windows)) yield break;
        if (!SafeAccessor.TryGet<int?>(() => windows.Count, out var count)) yield break;
        for (var i = 1; i <= count; i++)
        {
            var idx = i;
            if (SafeAccessor.TryGet<DocumentWindow>(() => windows[idx], out var window))
            {
                yield return window;
            }
        }
    }

    /// <summary>
    /// Gets the properties and methods that apply to a slide show window.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation </param>
    /// <returns>The result of the PresentationRuntime SlideShowWindow</returns>
    [InteropNavigation(typeof(SlideShowWindowDefinition))]
    public static SlideShowWindow SlideShowWindow(Presentation p)
    {
        // Read directly; when no slide show is running, the interop error reaches the caller.
        return p.SlideShowWindow;
    }
}
