using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using PowerPointInterop = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors;

/// <summary>
/// Maps PowerPoint Application COM objects to Application schema instances.
/// </summary>
internal static class ApplicationExtractor
{
    /// <summary>
    /// Extracts Application information from a PowerPoint Application object.
    /// </summary>
    /// <param name="interopApplication">The PowerPoint Application COM object.</param>
    /// <returns>An Application instance with extracted values, or null if input is null.</returns>
    public static Core.Schema.Application? Extract(PowerPointInterop.Application? interopApplication)
    {
        // A null application yields null; the fields inside are filled independently, and any of
        // them can be null.
        if (interopApplication == null)
        {
            return null;
        }

        var application = new Core.Schema.Application
        {
            Version = ComSafeAccessor.TryGet(() => interopApplication.Version),
            Presentations = ExtractPresentations(interopApplication),
            ActivePresentation = ExtractActivePresentation(interopApplication)
        };

        return application;
    }

    /// <summary>
    /// Extracts active presentation identifier.
    /// </summary>
    private static ExtractedPresentationRef? ExtractActivePresentation(PowerPointInterop.Application interopApplication)
    {
        // A missing active presentation and a COM failure both produce null here.
        var fullName = ComSafeAccessor.TryGet(() => interopApplication.ActivePresentation?.FullName);

        if (fullName == null)
        {
            return null;
        }

        return new ExtractedPresentationRef
        {
            FullName = fullName
        };
    }

    /// <summary>
    /// Extracts all presentations in the application.
    /// </summary>
    private static IList<ExtractedPresentationRef>? ExtractPresentations(PowerPointInterop.Application interopApplication)
    {
        // The collection and its count are read separately; if either fails, the whole list is
        // null rather than empty.
        var presentations = ComSafeAccessor.TryGet(() => interopApplication.Presentations);
        var count = ComSafeAccessor.TryGet(() => presentations?.Count);

        if (presentations == null || !count.HasValue)
        {
            return null;
        }

        var presentationList = new List<ExtractedPresentationRef>();

        // Iterate through presentations collection using indexed access
        for (var i = 1; i <= count.Value; i++)
        {
            // The loop variable is copied into a local so that the lambda captures the value for
            // this iteration.
            var index = i;
            // The COM collection is 1-based, so indexes run from 1 to Count inclusive; entries
            // whose name cannot be read are skipped.
            var fullName = ComSafeAccessor.TryGet(() => presentations[index]?.FullName);

            if (fullName != null)
            {
                presentationList.Add(new ExtractedPresentationRef
                {
                    FullName = fullName
                });
            }
        }

        return presentationList;
    }
}
