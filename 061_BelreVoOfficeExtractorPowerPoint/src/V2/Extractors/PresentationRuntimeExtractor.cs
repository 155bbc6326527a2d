/*
 * Extracts the runtime state of an open presentation. The id, name, saved state and read-only
 * state are copied only when their flags are set, and application and window data go to their own
 * extractors. A null input, or a where clause that rejects the runtime, gives null.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class PresentationRuntimeExtractor
    {
        public static PresentationRuntime ExtractRuntime(ICachedPresentationRuntime cached, PresentationRuntimeQuery query)
        {
            if (cached == null || query == null) return null;

            CompiledPresentationRuntimeWhere compiledWhere = CompiledPresentationRuntimeWhere.From(query.Where);

            if (compiledWhere != null && compiledWhere.Matches(cached) == false) return null;

            // The Application sub-query reaches ApplicationExtractor, which describes
            // presentations through ExtractedPresentationRefExtractor rather than through
            // PresentationExtractor.
            return new PresentationRuntime
            {
                OpenPresentationId = query.OpenPresentationId.GetValueOrDefault() ? cached.OpenPresentationId : null,
                Name = query.Name.GetValueOrDefault() ? cached.Name : null,
                Saved = query.Saved.GetValueOrDefault() ? cached.Saved : (bool?) null,
                ReadOnly = query.ReadOnly.GetValueOrDefault() ? cached.ReadOnly : (bool?) null,
                Application = ApplicationExtractor.ExtractApplication(cached.Application, query.Application),
                Windows = WindowsExtractor.ExtractWindows(cached.Windows, query.Windows),
                SlideShowWindow = SlideShowWindowExtractor.ExtractSlideShowWindow(cached.SlideShowWindow, query.SlideShowWindow)
            };
        }
    }
}
