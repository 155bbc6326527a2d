/*
 * Exposes presentation.getSlideCount, returning the count from the presentation operations
 * service. It takes no presentation reference, so the service alone decides which presentation is
 * counted.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    public partial class GetSlideCountHandler : IPrimitiveHandler
    {
        private readonly IPowerPointPresentationOperations _presentationOperations;

        public string Name => "presentation.getSlideCount";

        public GetSlideCountHandler(IPowerPointPresentationOperations presentationOperations)
        {
            _presentationOperations = presentationOperations ??
                                      throw new ArgumentNullException(nameof(presentationOperations));
        }

        public int Invoke()
        {
            // Any exception from the service propagates unchanged.
            return _presentationOperations.GetSlideCount();
        }
    }
}
