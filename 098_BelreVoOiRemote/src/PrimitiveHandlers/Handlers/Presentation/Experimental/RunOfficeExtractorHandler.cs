/*
 * Runs the office extractor over a presentation and returns its schema model. When the options
 * carry a presentation reference, a locator resolves it and a factory builds an extractor for that
 * presentation. Otherwise the injected default extractor is used. Both paths get the same filter
 * options, converted from the request.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core;
using BelreVo.OiRemote.PrimitiveHandlers.Helpers;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation.OfficeExtractor;
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation.Experimental
{
    public class RunOfficeExtractorHandler : IPrimitiveHandler
    {
        private readonly IPresentationExtractor _extractor;
        private readonly IPresentationByRefLocator _locator;
        private readonly IPresentationExtractorFactory _extractorFactory;

        public RunOfficeExtractorHandler(IPresentationExtractor extractor, IPresentationByRefLocator locator, IPresentationExtractorFactory extractorFactory)
        {
            _extractor = extractor ?? throw new ArgumentNullException(nameof(extractor));
            _locator = locator ?? throw new ArgumentNullException(nameof(locator));
            _extractorFactory = extractorFactory ?? throw new ArgumentNullException(nameof(extractorFactory));
        }

        public string Name => "presentation.experimental.runOfficeExtractor";

        public BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Presentation Invoke(RunOfficeExtractorOptions options = null)
        {
            // Null options yield null filter options, which are handed to the extractor as they
            // are.
            var extractorOptions = options?.ToExtractorFilterOptions();

            // Only a non-null PresentationRef selects the locator path, so options without one
            // fall through to the default extractor.
            if (options?.PresentationRef is not null)
            {
                var targetPresentation = _locator.FindByRefOrActive(options.PresentationRef);
                // A new extractor is created on every call for the located presentation, and the
                // injected default extractor is not used on this path.
                var presentationExtractor = _extractorFactory.CreateExtractor(targetPresentation);

                return presentationExtractor.Extract(extractorOptions);
            }

            return _extractor.Extract(extractorOptions);
        }
    }
}
