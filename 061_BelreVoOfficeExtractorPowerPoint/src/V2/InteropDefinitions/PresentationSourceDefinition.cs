using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using Microsoft.Office.Interop.PowerPoint;
using Schema = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;

/// <summary>
/// /Presentation class with the purpose of accessing the presentation related fields from the office interop and abstract the data via modules.
/// </summary>
[ExcludeFromCodeCoverage]
[InteropDefinition(typeof(Schema.PresentationSource), typeof(PresentationSourceQuery))]
public static class PresentationSourceDefinition
{
    /// <summary>
    /// Gets the full name with the end-user's operating system naming convention for both path and object name.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation </param>
    /// <returns>The result of the presentation source FullName command</returns>
    public static string FullName(Presentation p)
    {
        // Not wrapped in SafeAccessor; an interop failure is thrown to the caller.
        return p.FullName;
    }

    /// <summary>
    /// Gets the server location for the object.
    /// </summary>
    /// <param name="p">Microsoft.Office.Interop.PowerPoint.Presentation </param>
    /// <returns>The result of the presentation source Path command</returns>
    public static string Path(Presentation p)
    {
        // Path is the folder only, without the file name that FullName includes.
        return p.Path;
    }
}
