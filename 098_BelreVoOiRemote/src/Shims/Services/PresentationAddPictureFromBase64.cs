/*
 * Defines the options for placing a base64 image in PowerPoint and the service that places it.
 * AddPicture validates input and picks the target presentation (given or active) and slide (by id
 * or active). It decodes the image into a temporary file and inserts it embedded on the slide. It
 * then optionally locks the aspect ratio and selects the picture, and returns the shape's ids,
 * name and geometry as a PowerPointShapeModel. The temporary file is removed in a finally block on
 * both success and failure.
 */
using System;
using System.IO.Abstractions;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.Shims.Interfaces;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using BelreVo.Utilities.Office.PowerPoint.Exceptions;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using Shape = Microsoft.Office.Interop.PowerPoint.Shape;
using Slide = Microsoft.Office.Interop.PowerPoint.Slide;

namespace BelreVo.OiRemote.Shims.Services;

/// <summary>
/// Options for adding a picture from base64.
/// </summary>
public class PresentationAddPictureOptions
{
    /// <summary>
    /// Slide identified by its ID where to add picture,
    /// null means the active one from the active presentation.
    /// </summary>
    public string? TargetSlideId { get; set; }
    
    /// <summary>
    /// Left coordinate in points.
    /// </summary>
    public float Left { get; set; }
    
    /// <summary>
    /// Top coordinate in points.
    /// </summary>
    public float Top { get; set; }
    
    /// <summary>
    /// Width in points.
    /// </summary>
    public float? Width { get; set; }
    
    /// <summary>
    /// Height in points.
    /// </summary>
    public float? Height { get; set; }
    
    /// <summary>
    /// Whether to select the image after adding.
    /// </summary>
    public bool ShouldSelectImage { get; set; } = false;
    
    /// <summary>
    /// Target presentation where to add picture, null means active presentation.
    /// </summary>
    public Presentation? TargetPresentation { get; set; }
    
    /// <summary>
    /// Whether to lock aspect ratio of the picture.
    /// </summary>
    public bool? LockAspectRatio { get; set; }
}

/// <summary>
/// Default implementation of IPresentationAddPictureFromBase64 using PowerPoint COM interop.
/// </summary>
public partial class PresentationAddPictureFromBase64 : IPresentationAddPictureFromBase64
{
    private readonly IPowerPointApplicationWrapper _powerPointAppWrapper;
    private readonly IPowerPointSlideSelector _slideSelector;

    private readonly IFileSystem _fileSystem;

    public PresentationAddPictureFromBase64(
        IPowerPointApplicationWrapper powerPointAppWrapper,
        IFileSystem fileSystem,
        IPowerPointSlideSelector slideSelector)
    {
        _powerPointAppWrapper = powerPointAppWrapper ?? throw new ArgumentNullException(nameof(powerPointAppWrapper));
        _fileSystem = fileSystem ?? throw new ArgumentNullException(nameof(fileSystem));
        _slideSelector = slideSelector ?? throw new ArgumentNullException(nameof(slideSelector));
    }

    /// <inheritdoc />
    public PowerPointShapeModel AddPicture(string imageBase64, PresentationAddPictureOptions options)
    {
        if (imageBase64 == null)
        {
            throw new ArgumentNullException(nameof(imageBase64));
        }
        if (imageBase64 == "")
        {
            throw new ArgumentException("The base64 image cannot be empty.", nameof(imageBase64));
        }
        if (options == null)
        {
            throw new ArgumentNullException(nameof(options));
        }

        // An explicit target presentation takes precedence; the active one is only a fallback.
        Presentation? presentation = options.TargetPresentation ?? _powerPointAppWrapper.ActivePresentation;
        if (presentation == null)
        {
            throw new PowerPointNoActivePresentationException();
        }
        
        Slide slide = ResolveSlide(presentation, options.TargetSlideId);

        // Decoding precedes temp file creation, so malformed base64 throws FormatException without
        // leaving a file.
        byte[] imageBytes = Convert.FromBase64String(imageBase64);
        string tempFilePath = _fileSystem.Path.GetTempFileName();
        try
        {
            _fileSystem.File.WriteAllBytes(tempFilePath, imageBytes);

            // LinkToFile false and SaveWithDocument true embed the image, so the temp file is no
            // longer needed; -1 for a missing width or height asks PowerPoint to use the picture's
            // own size.
            Shape picture = slide.Shapes.AddPicture(
                tempFilePath,
                MsoTriState.msoFalse,
                MsoTriState.msoTrue,
                options.Left,
                options.Top,
                options.Width ?? -1,
                options.Height ?? -1
            );

            if (picture == null)
            {
                throw new InvalidOperationException("Failed to add picture to PowerPoint slide.");
            }

            // When left unset, the picture keeps PowerPoint's default aspect-ratio setting.
            if (options.LockAspectRatio.HasValue)
            {
                picture.LockAspectRatio = options.LockAspectRatio.Value
                    ? MsoTriState.msoTrue
                    : MsoTriState.msoFalse;
            }

            if (options.ShouldSelectImage)
            {
                // Selection needs a window showing the presentation, so a presentation with no
                // windows fails here; the picture stays on the slide when this throws.
                if (presentation.Windows.Count == 0)
                {
                    throw new InvalidOperationException(
                        "Cannot select image: the target presentation has no open windows.");
                }
                // The Windows collection is 1-based in COM, so this is the presentation's first
                // window.
                DocumentWindow window = presentation.Windows[1];
                // The window is activated and moved to the picture's slide only when they differ
                // from the active ones, so the shape is in view before Select.
                if (!ReferenceEquals(presentation, _powerPointAppWrapper.ActivePresentation))
                {
                    window.Activate();
                }
                if (!ReferenceEquals(slide, _powerPointAppWrapper.ActiveSlide))
                {
                    window.View.GotoSlide(slide.SlideIndex);
                }
                picture.Select(MsoTriState.msoTrue);
            }

            // Slide and shape ids are returned as strings, and geometry is read back from the
            // shape, so it reflects the size PowerPoint actually applied.
            return new PowerPointShapeModel
            {
                SlideId = slide.SlideID.ToString(),
                Id = picture.Id.ToString(),
                Name = picture.Name,
                Top = picture.Top,
                Left = picture.Left,
                Width = picture.Width,
                Height = picture.Height
            };
        }
        finally
        {
            // Delete failures are ignored so they can't mask an exception or discard the result.
            if (_fileSystem.File.Exists(tempFilePath))
            {
                try
                {
                    _fileSystem.File.Delete(tempFilePath);
                }
                catch
                {
                }
            }
        }
    }
    
    /// <summary>
    /// With a slide id, the slide is looked up in the given presentation; without one, the
    /// application's active slide is used, even when a different target presentation was given.
    /// </summary>
    private Slide ResolveSlide(Presentation presentation, string? targetSlideId)
    {
        if (!string.IsNullOrEmpty(targetSlideId))
        {
            return _slideSelector.FindSlideById(presentation, targetSlideId!);
        }
        Slide? slide = _powerPointAppWrapper.HasActiveSlide ? _powerPointAppWrapper.ActiveSlide : null;
        if (slide == null)
        {
            throw new PowerPointNoActiveSlideException();
        }
        return slide;
    }
}
