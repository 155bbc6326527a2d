using System;
using CoreAlias = BelreVo.OfficeExtractor.PowerPoint.Core;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using Navigation = BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2;

/// <summary>
/// Primary entry point for interop based extraction of PowerPoint presentations.
/// </summary>
public class OfficeInteropPresentationExtractor2 : IPresentationExtractor2
{
    /// <summary>
    /// Extracts information from a PowerPoint presentation using the provided query options.
    /// </summary>
    /// <param name="interopPresentation">The PowerPoint presentation to extract data from.</param>
    /// <param name="options">Options that control what data is extracted.</param>
    /// <returns>The extracted PowerPoint presentation.</returns>
    /// <exception cref="ArgumentNullException"><paramref name="interopPresentation"/> is null.</exception>
    /// <exception cref="CoreAlias.OfficeExtractorPowerPointException">The presentation could not be extracted from.</exception>
    public CoreAlias.V2.Schema.Presentation Extract(Microsoft.Office.Interop.PowerPoint.Presentation interopPresentation, Navigation.PresentationQuery? options = default)
    {
        // Checked before the try block so the argument error surfaces as ArgumentNullException
        // rather than being wrapped as UnknownError.
        if(interopPresentation == null)
        {
            throw new ArgumentNullException(nameof(interopPresentation));
        }

        try
        {
            // The interop presentation is wrapped in a cache for this call only, and a null query
            // falls back to an empty PresentationQuery.
            return PresentationExtractor.ExtractPresentation(new CachedPresentation(interopPresentation), options ?? new Navigation.PresentationQuery());
        }
        catch(CoreAlias.OfficeExtractorPowerPointException)
        {
            // Library exceptions pass through untouched so their error code survives.
            throw;
        }
        catch(Exception ex)
        {
            // Every other exception is wrapped under the UnknownError code with the original kept
            // as the inner exception.
            throw new CoreAlias.OfficeExtractorPowerPointException("UnknownError", ex);
        }
    }
}
