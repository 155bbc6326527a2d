/*
 * Implements the presentation.addImageFromBase64 primitive. It validates the base64 image text,
 * translates the optional caller options into a PresentationAddPictureOptions, and hands both to
 * the injected add-picture service, returning that service's shape model unchanged. The target
 * presentation is resolved through the locator on every call, from the optional presentation
 * reference.
 */
using System;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.OiRemote.Shims.Services;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    public class AddImageFromBase64Handler : IPrimitiveHandler
    {
        private readonly IPresentationAddPictureFromBase64 _addPicture;
        private readonly IPresentationByRefLocator _locator;
        
        public string Name => "presentation.addImageFromBase64";

        public AddImageFromBase64Handler(
            IPresentationAddPictureFromBase64 addPicture,
            IPresentationByRefLocator locator
        )
        {
            _addPicture = addPicture ?? throw new ArgumentNullException(nameof(addPicture));
            _locator = locator ?? throw new ArgumentNullException(nameof(locator));
        }
        
        public PowerPointShapeModel Invoke(string imageBase64, AddImageOptions addImageOptions = null)
        {
            // Null and empty strings are both rejected; the content is not checked for valid
            // base64 here.
            if (string.IsNullOrEmpty(imageBase64))
            {
                throw new InvalidArgumentPrimitiveException($"{nameof(imageBase64)} cannot be null or empty.");
            }

            // When addImageOptions is null, Left and Top become 0 and ShouldSelectImage becomes
            // false, while TargetSlideId, Width, Height and LockAspectRatio stay null. The locator
            // is still called, with a null reference.
            return _addPicture.AddPicture(imageBase64, new PresentationAddPictureOptions()
            {
                TargetSlideId = addImageOptions?.TargetSlideId,
                Left = addImageOptions?.Left ?? default,
                Top = addImageOptions?.Top ?? default,
                Width = addImageOptions?.Width,
                Height = addImageOptions?.Height,
                ShouldSelectImage = addImageOptions?.ShouldSelectImage ?? false,
                TargetPresentation = _locator.FindByRefOrActive(addImageOptions?.PresentationRef),
                LockAspectRatio = addImageOptions?.LockAspectRatio ?? null,
            });
        }
    }
}
