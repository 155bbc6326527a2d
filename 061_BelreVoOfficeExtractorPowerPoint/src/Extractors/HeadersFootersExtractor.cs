/*
 * Copies the date/time, header, footer and slide-number placeholders of a PowerPoint
 * HeadersFooters COM object into schema objects, along with its title-slide display flag. The
 * public Extract builds the container. Each ExtractX helper fetches one HeaderFooter from the COM
 * object and hands it to the private Extract overload, all inside ComSafeAccessor.TryGet. Because
 * of that wrapping, a placeholder whose COM getter throws comes back null while the others are
 * still filled in.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Core;
using PowerPointInterop = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors;

/// <summary>
/// Maps PowerPoint HeadersFooters COM objects to HeadersFooters schema instances.
/// </summary>
internal static class HeadersFootersExtractor
{
    /// <summary>
    /// Extracts HeadersFooters information from a PowerPoint HeadersFooters object.
    /// </summary>
    /// <param name="interopHeadersFooters">The PowerPoint HeadersFooters COM object.</param>
    /// <returns>A HeadersFooters instance with extracted values, or null if input is null.</returns>
    public static Core.Schema.HeadersFooters? Extract(PowerPointInterop.HeadersFooters? interopHeadersFooters)
    {
        if (interopHeadersFooters == null)
        {
            return null;
        }

        // DisplayOnTitleSlide is null if unreadable, and true only for msoTrue.
        var headersFooters = new Core.Schema.HeadersFooters
        {
            DateAndTime = ExtractDateAndTime(interopHeadersFooters),
            DisplayOnTitleSlide = ComSafeAccessor.TryGetAsNullable(() => interopHeadersFooters.DisplayOnTitleSlide)
                ?.Equals(MsoTriState.msoTrue),
            Footer = ExtractFooter(interopHeadersFooters),
            Header = ExtractHeader(interopHeadersFooters),
            SlideNumber = ExtractSlideNumber(interopHeadersFooters)
        };

        return headersFooters;
    }

    /// <param name="interopHeaderFooter">The PowerPoint HeaderFooter COM object.</param>
    private static HeaderFooter Extract(PowerPointInterop.HeaderFooter interopHeaderFooter)
    {
        // Each field is read on its own, so one failing getter nulls only that field. Format goes
        // through ConvertDateTimeFormat only when it was read.
        var output = new HeaderFooter
        {
            Format = ComSafeAccessor.TryGetAsNullable(() => interopHeaderFooter.Format).ConvertIfHasValue(source => source.ConvertDateTimeFormat()),
            Text = ComSafeAccessor.TryGet(() => interopHeaderFooter.Text),
            UseFormat = ComSafeAccessor.TryGetAsNullable(() => interopHeaderFooter.UseFormat)?.Equals(MsoTriState.msoTrue),
            Visible = ComSafeAccessor.TryGetAsNullable(() => interopHeaderFooter.Visible)?.Equals(MsoTriState.msoTrue)
        };

        return output;
    }

    private static HeaderFooter? ExtractDateAndTime(PowerPointInterop.HeadersFooters? headersFooters)
    {
        // The property read happens inside the lambda, so an exception from
        // headersFooters.DateAndTime itself is caught and yields null, as does a null container.
        return headersFooters == null ? null : ComSafeAccessor.TryGet(() => Extract(headersFooters.DateAndTime));
    }

    private static HeaderFooter? ExtractHeader(PowerPointInterop.HeadersFooters? headersFooters)
    {
        // Same pattern as ExtractDateAndTime, for the Header placeholder.
        return headersFooters == null ? null : ComSafeAccessor.TryGet(() => Extract(headersFooters.Header));
    }

    private static HeaderFooter? ExtractFooter(PowerPointInterop.HeadersFooters? headersFooters)
    {
        return headersFooters == null ? null : ComSafeAccessor.TryGet(() => Extract(headersFooters.Footer));
    }

    private static HeaderFooter? ExtractSlideNumber(PowerPointInterop.HeadersFooters? headersFooters)
    {
        return headersFooters == null ? null : ComSafeAccessor.TryGet(() => Extract(headersFooters.SlideNumber));
    }
}
