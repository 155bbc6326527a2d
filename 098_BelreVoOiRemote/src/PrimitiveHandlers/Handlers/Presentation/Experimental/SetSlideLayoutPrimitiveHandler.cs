/*
 * Changes the layout of one slide, named by slide id, to the layout the caller names, optionally
 * within a given slide master. Invoke rejects null ids and layout names and resolves the
 * presentation from the optional reference or the active one. It then delegates the change to the
 * presentation operations.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation.Experimental
{
    public partial class SetSlideLayoutPrimitiveHandler : IPrimitiveHandler
    {
        private readonly IPowerPointPresentationOperations _presentationOperations;

        private readonly IPresentationByRefLocator _presentationByRefLocator;

        /// <inheritdoc />
        public string Name => "presentation.experimental.setSlideLayout";

        public SetSlideLayoutPrimitiveHandler(IPowerPointPresentationOperations presentationOperations, IPresentationByRefLocator presentationByRefLocator)
        {
            _presentationOperations = presentationOperations ?? throw new ArgumentNullException(nameof(presentationOperations));
            _presentationByRefLocator = presentationByRefLocator ?? throw new ArgumentNullException(nameof(presentationByRefLocator));
        }

        /// <summary>
        /// Only null is rejected for the two names. Empty strings and names that match nothing
        /// reach SetSlideLayout, whose handling decides the outcome.
        /// </summary>
        public void Invoke(string slideId, string layoutName, SetSlideLayoutPrimitiveOptions options = null)
        {
            if (slideId == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(slideId));
            }

            if (layoutName == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(layoutName));
            }

            var presentation = _presentationByRefLocator.FindByRefOrActive(options?.PresentationRef);

            // The slide master name is null when options are omitted, so SetSlideLayout then gets
            // no master to narrow the search.
            _presentationOperations.SetSlideLayout(slideId, layoutName, options?.SlideMasterName, presentation);
        }
    }
}
