using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using Microsoft.Office.Interop.PowerPoint;
using Schema = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;

/// <summary>
/// ApplicationDefinition class with the purpose of accessing the current application of powerpoint runtime.
/// </summary>
[ExcludeFromCodeCoverage]
[InteropDefinition(typeof(Schema.Application), typeof(ApplicationQuery))]
public static class ApplicationDefinition
{
    /// <summary>
    /// Gets the information in string format of the PowerPoint version. Read-only String.
    /// </summary>
    /// <param name="app">Microsoft.Office.Interop.PowerPoint.Application</param>
    /// <returns>The result of the application version command</returns>
    public static string? Version(Application app)
    {
        // Unguarded read; the nullable return type does not turn an interop failure into null.
        return app.Version;
    }

    /// <summary>
    /// Gets the active presentation.
    /// </summary>
    /// <param name="app">Microsoft.Office.Interop.PowerPoint.Application</param>
    /// <returns>The presentation object containing the reference to call presentation definitions</returns>
    [InteropNavigation(typeof(ExtractedPresentationRefDefinition))]
    public static Presentation ActivePresentation(Application app)
    {
        // Unguarded; with no presentation open this read throws rather than returning null.
        return app.ActivePresentation;
    }

    /// <summary>
    /// Gets the collection of Presentation objects in the Microsoft.Office.Interop.PowerPoint.Child.
    /// </summary>
    /// <param name="app">Microsoft.Office.Interop.PowerPoint.Application</param>
    /// <returns>Array of Microsoft.Office.Interop.PowerPoint.Presentation* objects</returns>
    [InteropCollection(typeof(ExtractedPresentationRefDefinition))]
    public static IEnumerable<Presentation> Presentations(Application app)
    {
        // Presentations are walked by 1-based index; one that cannot be read is skipped and the
        // rest are still returned.
        if (!SafeAccessor.TryGet<Presentations>(() => app.Presentations, out var presentations)) yield break;
        if (!SafeAccessor.TryGet<int?>(() => presentations.Count, out var count)) yield break;
        for (var i = 1; i <= count; i++)
        {
            var idx = i;
            // Each presentation is exposed through ExtractedPresentationRefDefinition, which gives
            // only its full name and open id.
            if (SafeAccessor.TryGet<Presentation>(() => presentations[idx], out var presentation))
            {
                yield return presentation;
            }
        }
    }
}
