using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using Schema = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;

/// <summary>
/// ExtraColor class with the purpose of accessing the ExtraColor related fields from the presentation office interop and abstract the data via modules.
/// </summary>
[ExcludeFromCodeCoverage]
[InteropDefinition(typeof(Schema.ExtraColor), typeof(ExtraColorsQuery))]
public static class ExtraColorDefinition
{
    /// <summary>
    /// Gets the resulting RGB color as a hex color string.
    /// </summary>
    /// <param name="e">The extra color entry</param>
    /// <returns>The hex color converted from the OLE color value</returns>
    public static string Rgb(ExtraColorEntry e)
    {
        // The entry holds the raw OLE integer, and conversion to a hex string happens only when
        // Rgb is requested.
        return BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers.ColorConverter.OleToHexColor(e.OleRgb);
    }
}
