/*
 * Builds a snapshot of the active PowerPoint presentation and, when there is one, of its active
 * slide. Invoke first checks that a presentation is open and throws a PrimitivesException with
 * code MissingActivePresentation if none is. It then copies file details, the read-only and saved
 * flags, an open-presentation id, the creation date, an author hash and the tags into a
 * PresentationContext. Slide details are added only when an active slide is found, so SlideContext
 * otherwise stays unset.
 */
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.OiRemote.PowerPoint.Helpers;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation.Experimental
{
    public partial class GetActivePresentationContextHandler : IPrimitiveHandler
    {
        private readonly IPowerPointApplicationWrapper _applicationWrapper;
        private readonly IPresentationTagger _presentationTagger;

        public GetActivePresentationContextHandler(IPowerPointApplicationWrapper applicationWrapper, IPresentationTagger tagger)
        {
            Name = "presentation.experimental.getActivePresentationContext";

            _applicationWrapper = applicationWrapper ?? throw new ArgumentNullException(nameof(applicationWrapper));
            _presentationTagger = tagger ?? throw new ArgumentNullException(nameof(tagger));
        }

        public string Name { get; }

        public ActivePresentationContext Invoke()
        {
            ActivePresentationContext activePresentationContext = new ActivePresentationContext();

            // The check runs before any read of ActivePresentation, so a missing presentation
            // reaches the caller as the MissingActivePresentation code.
            if (!_applicationWrapper.HasActivePresentation)
            {
                throw new PrimitivesException("MissingActivePresentation", "No active presentation is open.");
            }

            var activePresentation = _applicationWrapper.ActivePresentation;

            // MsoTriState values are compared only with msoTrue, so msoFalse or any other state
            // maps to false. When the Creation Date built-in property can't be read, CreationDate
            // falls back to default(DateTime).
            activePresentationContext.PresentationContext = new PresentationContext
            {
                Name = activePresentation.Name,
                Path = activePresentation.Path,
                FullName = activePresentation.FullName,
                ReadOnly = activePresentation.ReadOnly == Microsoft.Office.Core.MsoTriState.msoTrue,
                OpenPresentationId = OpenPresentationIdHelper.GetOpenPresentationId(activePresentation),
                Saved = activePresentation.Saved == Microsoft.Office.Core.MsoTriState.msoTrue,
                CreationDate = activePresentation.TryGetBuiltInPropertyValue("Creation Date", out DateTime creationDate) ? creationDate : default,
                CreatorId = activePresentation.GetAuthorHash(),
                Tags = _presentationTagger.GetPresentationTags(activePresentation)
            };

            // A presentation can be open with no active slide, and in that case the context is
            // returned with only PresentationContext filled.
            var activeSlide = activePresentation.GetActiveSlideOrNull();
            if (activeSlide == null)
            {
                return activePresentationContext;
            }

            // SlideIndex is shifted to zero-based, so the first slide, with SlideIndex 1, is
            // reported as 0. SlideNumber is copied unchanged, and the numeric SlideID is turned
            // into a string.
            activePresentationContext.SlideContext = new SlideContext
            {
                SlideId = activeSlide.SlideID.ToString(),
                SlideIndex = activeSlide.SlideIndex - 1,
                SlideNumber = activeSlide.SlideNumber
            };

            return activePresentationContext;
        }
    }
}
