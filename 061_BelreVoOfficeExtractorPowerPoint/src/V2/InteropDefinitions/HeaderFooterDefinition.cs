/*
 * Reads one header, footer, date or slide-number entry: its text, two tri-state flags turned into
 * bool, and its date-time format mapped by DateTimeEnumConverter.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Attributes;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using Microsoft.Office.Core;
using System.Diagnostics.CodeAnalysis;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using PowerPoint = Microsoft.Office.Interop.PowerPoint;

    [ExcludeFromCodeCoverage]
    [InteropDefinition(typeof(HeaderFooter), typeof(HeaderFooterQuery))]
    public static class HeaderFooterDefinition
    {
        /// <summary>
        /// Text is read without TryGet, so whatever the getter returns or throws passes through
        /// unchanged.
        /// </summary>
        public static string Text(PowerPoint.HeaderFooter hf) => hf.Text;

        public static bool? Visible(PowerPoint.HeaderFooter hf) =>
            SafeAccessor.TryGet(() => hf.Visible, out MsoTriState state)
            ? state == MsoTriState.msoTrue
            : (bool?)null;

        public static bool? UseFormat(PowerPoint.HeaderFooter hf) =>
            SafeAccessor.TryGet(() => hf.UseFormat, out MsoTriState state)
            ? state == MsoTriState.msoTrue
            : (bool?)null;

        /// <summary>
        /// A failed read gives null rather than a default DateTimeFormat.
        /// </summary>
        public static DateTimeFormat? Format(PowerPoint.HeaderFooter hf) =>
            SafeAccessor.TryGet(() => hf.Format, out PowerPoint.PpDateTimeFormat f)
            ? DateTimeEnumConverter.ConvertDateTimeFormat(f)
            : (DateTimeFormat?)null;
    }
}
