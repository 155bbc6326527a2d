using System;
using BelreVo.OfficeExtractor.PowerPoint.Core;
using BelreVo.OfficeExtractor.PowerPoint.Core.Filtering;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using MsOffice = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop
{
    /// <summary>
    /// Primary entry point for interop based extraction of PowerPoint presentations.
    /// </summary>
    public class OfficeInteropPresentationExtractor : IPresentationExtractor
    {
        /// <summary>
        /// The office application to extract a presentation from. 
        /// If the <see cref="_presentation"/> is set then this is ignored as the active presentation is extracted directly.
        /// </summary>
        readonly MsOffice.Application? _application;

        /// <summary>
        /// The office presentation to extract. If not set then <see cref="_application"/> will be used to extract the active presentation.
        /// </summary>
        readonly MsOffice.Presentation? _presentation;

        /// <summary>
        /// Exactly one of the two fields is set per instance; this constructor leaves the
        /// presentation null so Extract resolves the active presentation at call time.
        /// </summary>
        public OfficeInteropPresentationExtractor(MsOffice.Application application)
        {
            _application = application ?? throw new ArgumentNullException(nameof(application));
        }

        /// <summary>
        /// Binding a presentation directly means the application field stays null and no
        /// active-presentation lookup is ever made.
        /// </summary>
        public OfficeInteropPresentationExtractor(MsOffice.Presentation presentation)
        {
            _presentation = presentation ?? throw new ArgumentNullException(nameof(presentation));
        }

        /// <summary>
        /// A null options argument is replaced by a default filter, so callers may omit it and
        /// still get the default extraction.
        /// </summary>
        public Core.Schema.Presentation Extract(ExtractorFilterOptions? options = default)
        {
            try
            {
                return PresentationExtractor.Extract(_presentation ?? GetActivePresentation(), options ?? new ExtractorFilterOptions());
            }
            catch (OfficeExtractorPowerPointException)
            {
                // Exceptions already of the library's own type are rethrown unchanged so their
                // specific code is not hidden behind UnknownError.
                throw;
            }
            catch (Exception ex)
            {
                // Any other failure, including COM errors from the interop calls, is wrapped so
                // callers only have to catch one exception type.
                throw new OfficeExtractorPowerPointException("UnknownError", ex);
            }
        }

        /// <summary>
        /// Reads ActivePresentation on every call, so the result follows whichever presentation is
        /// active when Extract runs.
        /// </summary>
        MsOffice.Presentation GetActivePresentation()
        {
            var ap = ComSafeAccessor.TryGet(() => _application?.ActivePresentation);
            // A null here covers both no open presentation and a failed COM access swallowed by
            // the accessor.
            if (ap == null)
            {
                throw new OfficeExtractorPowerPointException("MissingActivePresentation");
            }
            return ap;
        }
    }
}
