/*
 * Reads the identifier and display name of a PowerPoint table style, which is reached from
 * TableDefinition.Style. Both values come directly from the style object with no conversion.
 */
using System.Diagnostics.CodeAnalysis;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using AliasPP = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(TableStyle), typeof(TableStyleQuery))]
    public static class TableStyleDefinition
    {
        public static string Id(AliasPP.TableStyle ts) => ts.Id;
        public static string Name(AliasPP.TableStyle ts) => ts.Name;
    }
}
