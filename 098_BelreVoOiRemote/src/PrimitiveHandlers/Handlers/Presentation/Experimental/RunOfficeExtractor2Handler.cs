/*
 * Runs the V2 extractor over a presentation and returns the extracted model along with warnings
 * about query paths the validator does not recognise. The query is validated first. The
 * presentation is then resolved from the optional reference or the active one, and extraction runs
 * with the same query whatever the validation found. Unknown paths never stop extraction. They
 * become InvalidArgument errors attached to an otherwise successful result.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2;
using BelreVo.OiRemote.PrimitiveHandlers.Helpers;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using System;
using System.Linq;
using ExtractedPresentation = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.Presentation;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation.Experimental
{
    /// <summary>
    /// A Handler for Running the Office Extractor V2.
    /// </summary>
    public partial class RunOfficeExtractor2Handler : IPrimitiveHandler
    {
        private readonly IPresentationExtractor2 _extractor;

        private readonly IPresentationByRefLocator _locator;

        /// <summary>
        /// Initializes a new instance of <see cref="RunOfficeExtractor2Handler"/>.
        /// </summary>
        public RunOfficeExtractor2Handler(
            IPresentationByRefLocator locator,
            IPresentationExtractor2 extractor)
        {
            _locator = locator ?? throw new ArgumentNullException(nameof(locator));
            _extractor = extractor ?? throw new ArgumentNullException(nameof(extractor));
        }

        /// <summary>
        /// The name of the Primitive
        /// </summary>
        public string Name => "presentation.experimental.runOfficeExtractor2";

        /// <summary>
        /// Invokes Office Extractor on the presentation using the options.
        /// </summary>
        public PrimitivesResult<ExtractedPresentation, object> Invoke(RunOfficeExtractorOptions2 options = null)
        {
            // Validate yields the unmatched paths. The code below reads Count on the result
            // without a null check, including when the query is null.
            var unknownPaths = OfficeExtractorQueryValidator.Validate(options?.Query);
            var pres = _locator.FindByRefOrActive(options?.PresentationRef);
            var extractedPres = _extractor.Extract(pres, options?.Query);

            // A query whose paths are all recognised produces a result with data and no errors.
            if (unknownPaths.Count == 0)
            {
                return new PrimitivesResult<ExtractedPresentation, object>(extractedPres);
            }

            // For example, a query with two unrecognised paths gives the extracted presentation
            // plus two errors. Each error carries a message naming its path and a null context.
            return new PrimitivesResult<ExtractedPresentation, object>(extractedPres, unknownPaths.Select(path =>
                new PrimitivesResultError<object>("InvalidArgument", $"Unknown query property: '{path}'", null)).ToList());
        }
    }
}
