using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using BelreVo.Utilities.Office.OiRemote.PowerPoint.Helpers;
using Microsoft.Office.Interop.PowerPoint;
using Schema = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;

/// <summary>
/// /Presentation class with the purpose of accessing the presentation related fields from the office interop and abstract the data via modules.
/// </summary>
[ExcludeFromCodeCoverage]
[InteropDefinition(typeof(Schema.ExtractedPresentationRef), typeof(ExtractedPresentationRefQuery))]
public static class ExtractedPresentationRefDefinition
{
    /// <summary>
    /// Gets the full name with the end-user's operating system naming convention for both path and object name.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation </param>
    /// <returns>The result of the presentation FullName command</returns>
    public static string FullName(Presentation p)
    {
        // Unguarded read; failures propagate to the caller.
        return p.FullName;
    }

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
        // Uses the same helper as PresentationRuntimeDefinition so an id read here matches the
        // runtime id for the same presentation.
        return OpenPresentationIdHelper.GetOpenPresentationId(p);
    }
}
