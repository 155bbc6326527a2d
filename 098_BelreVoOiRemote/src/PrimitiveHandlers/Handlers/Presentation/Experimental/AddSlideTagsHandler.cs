/*
 * Writes name/value tags onto one slide, chosen by slide id, in a presentation given by optional
 * reference or else the active one. The injected ISlideTagger does the work. This handler only
 * checks arguments and resolves the presentation.
 */
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using System;
using System.Collections.Generic;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation.Experimental
{
    public partial class AddSlideTagsHandler : IPrimitiveHandler
    {
        private readonly ISlideTagger _addSlideTags;

        private readonly IPresentationByRefLocator _locator;

        /// <inheritdoc />
        public string Name => "presentation.experimental.addSlideTags";

        public AddSlideTagsHandler(ISlideTagger addSlideTags, IPresentationByRefLocator locator)
        {
            _addSlideTags = addSlideTags ?? throw new ArgumentNullException(nameof(addSlideTags));
            _locator = locator ?? throw new ArgumentNullException(nameof(locator));
        }

        public void Invoke(string slideId, Dictionary<string, string> tags, AddTagsOptions options = null)
        {
            // Both required arguments are checked before any presentation lookup. A null slide id
            // or tag dictionary therefore fails with ArgumentNullPrimitiveException before the
            // locator is called.
            if (slideId == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(slideId));
            }

            if (tags == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(tags));
            }

            var pres = _locator.FindByRefOrActive(options?.PresentationRef);
            _addSlideTags.AddSlideTags(slideId, tags, pres);
        }
    }
}
