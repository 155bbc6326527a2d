/*
 * Adds caller-given name/value tags to a presentation. Invoke checks that the tag dictionary
 * exists, then resolves the target from the optional presentation reference or the active
 * presentation. It hands both to the injected tagger, which does the writing. Both dependencies
 * are fixed at construction, and null ones are rejected there.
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
    public partial class AddPresentationTagsHandler : IPrimitiveHandler
    {
        private readonly IPresentationTagger _presentationTagger;

        private readonly IPresentationByRefLocator _locator;

        /// <inheritdoc />
        public string Name => "presentation.experimental.addPresentationTags";

        public AddPresentationTagsHandler(
            IPresentationTagger presentationTagger,
            IPresentationByRefLocator locator)
        {
            _presentationTagger = presentationTagger ?? throw new ArgumentNullException(nameof(presentationTagger));
            _locator = locator ?? throw new ArgumentNullException(nameof(locator));
        }

        public void Invoke(Dictionary<string, string> tags, AddTagsOptions options = null)
        {
            // Only a null dictionary is rejected. An empty one is passed to the tagger as is.
            if (tags == null)
            {
                throw new ArgumentNullPrimitiveException(nameof(tags));
            }

            var presentation = _locator.FindByRefOrActive(options?.PresentationRef);
            _presentationTagger.AddPresentationTags(presentation, tags);
        }
    }
}
