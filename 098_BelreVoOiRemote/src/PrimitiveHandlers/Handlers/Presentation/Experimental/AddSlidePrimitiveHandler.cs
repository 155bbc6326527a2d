/*
 * Inserts a new slide into a presentation and wraps the outcome. The locator supplies the target
 * presentation. The position, layout and slide master hints go untouched to the presentation
 * operations, and their return value becomes the AddSlidePrimitiveResult.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation.Experimental
{
    public partial class AddSlidePrimitiveHandler : IPrimitiveHandler
    {
        private readonly IPowerPointPresentationOperations _presentationOperations;

        private readonly IPresentationByRefLocator _presentationByRefLocator;

        /// <inheritdoc />
        public string Name => "presentation.experimental.addSlide";

        public AddSlidePrimitiveHandler(IPowerPointPresentationOperations presentationOperations, IPresentationByRefLocator presentationByRefLocator)
        {
            _presentationOperations = presentationOperations ?? throw new ArgumentNullException(nameof(presentationOperations));
            _presentationByRefLocator = presentationByRefLocator ?? throw new ArgumentNullException(nameof(presentationByRefLocator));
        }

        /// <summary>
        /// With no options, every hint is null and the locator picks the active presentation. How
        /// null hints are treated is left to AddNewSlide.
        /// </summary>
        public AddSlidePrimitiveResult Invoke(AddSlidePrimitiveOptions options = null)
        {
            var pres = _presentationByRefLocator.FindByRefOrActive(options?.PresentationRef);
            return new AddSlidePrimitiveResult(_presentationOperations.AddNewSlide(pres, options?.TargetSlideId, options?.LayoutName, options?.SlideMasterName));
        }
    }
}
