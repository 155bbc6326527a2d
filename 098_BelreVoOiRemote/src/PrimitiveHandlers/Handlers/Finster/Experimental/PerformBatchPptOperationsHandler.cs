/*
 * Runs a batch of PowerPoint operations described by a JSON string against one presentation, under
 * the primitive name finster.experimental.performBatchPptOperations. Invoke first resolves the
 * target presentation through the locator. It then passes the JSON, that presentation and an
 * optional create method to the operations service and returns the result as is. A failed result
 * is logged, not thrown, so callers must inspect the result flags.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Finster.Types;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using Newtonsoft.Json;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Finster.Experimental
{
    public partial class PerformBatchPptOperationsHandler : IPrimitiveHandler
    {
        private readonly IPowerPointPresentationOperations _powerPointPresentationOperations;

        private readonly IPresentationByRefLocator _locator;
        
        public string Name
        {
            get
            {
                return "finster.experimental.performBatchPptOperations";
            }
        }
        
        public PerformBatchPptOperationsHandler(
            IPowerPointPresentationOperations powerPointPresentationOperations,
            IPresentationByRefLocator locator)
        {
            _powerPointPresentationOperations = powerPointPresentationOperations ?? throw new ArgumentNullException(nameof(powerPointPresentationOperations));
            _locator = locator ?? throw new ArgumentNullException(nameof(locator));
        }

        public PerformBatchPPTOperationsResult Invoke(string json, PerformBatchPptOperationsOptions options = null)
        {
            // Null options yield a null reference here and a null create method below, and the
            // locator decides what a null reference resolves to.
            var presentation = _locator.FindByRefOrActive(options?.PresentationRef);
            
            var result = _powerPointPresentationOperations.PerformBatchOperations(
                json,
                presentation,
                options?.CreateMethod);

            // Logs when either flag is false, with the whole result serialized to JSON for
            // diagnosis, and the result is returned either way.
            if (!result.IsEntireOperationSuccessful || !result.IsJsonParsed)
            {
                OfficeLogger.Error("PerformBatchPptOperations completed with failures.\n\n" +
                    $"JsonParsed: {result.IsJsonParsed}.\n\n" +
                    $"Result: {JsonConvert.SerializeObject(result)}");
            }
            
            return result;
        }
    }
}
