/*
 * Builds the presentation.experimental.getSlideList result. It resolves the target presentation
 * from the optional reference, walks its slides in collection order, and returns one SlideInfo per
 * slide with ID, number, title, subtitle, header and tags. Placeholder text comes from scanning
 * each slide's shapes for the first text-bearing placeholder of the requested type. COM failures
 * become a null value rather than an error, and NormalizeText trims the text or maps blank text to
 * null.
 */
using System;
using System.Collections.Generic;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;
using BelreVo.Utilities.Office.OiRemote.Interfaces;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    /// <summary>
    /// Primitive handler that returns ordered slide metadata for the targeted presentation.
    /// </summary>
    public partial class GetSlideListHandler : IPrimitiveHandler
    {
        private readonly ISlideTagger _slideTagger;

        private readonly IPresentationByRefLocator _locator;

        /// <summary>
        /// Initializes a new instance of <see cref="GetSlideListHandler"/>.
        /// </summary>
        /// <param name="locator">Resolver used to obtain presentations by ref or active instance.</param>
        /// <param name="slideTagger">Handler for working with slide tags.</param>
        public GetSlideListHandler(IPresentationByRefLocator locator, ISlideTagger slideTagger)
        {
            _locator = locator ?? throw new ArgumentNullException(nameof(locator));
            _slideTagger = slideTagger ?? throw new ArgumentNullException(nameof(slideTagger));
        }

        /// <inheritdoc />
        public string Name => "presentation.experimental.getSlideList";

        /// <inheritdoc />
        public GetSlideListResult Invoke(GetSlideListOptions options = null)
        {
            var presentation = _locator.FindByRefOrActive(options?.PresentationRef);

            var slides = new List<SlideInfo>();

            // Each slide triggers three shape scans, one for each placeholder type.
            foreach (PowerPoint.Slide slide in presentation.Slides)
            {
                // Slide IDs are converted to strings. A missing or blank placeholder leaves Title,
                // Subtitle or Header null.
                slides.Add(new SlideInfo
                {
                    SlideId = slide.SlideID.ToString(),
                    Number = slide.SlideNumber,
                    Title = ExtractPlaceholderText(slide, PowerPoint.PpPlaceholderType.ppPlaceholderTitle),
                    Subtitle = ExtractPlaceholderText(slide, PowerPoint.PpPlaceholderType.ppPlaceholderSubtitle),
                    Header = ExtractPlaceholderText(slide, PowerPoint.PpPlaceholderType.ppPlaceholderHeader),
                    Tags = (Dictionary<string, string>)_slideTagger.GetSlideTags(slide),
                });
            }

            return new GetSlideListResult
            {
                Slides = slides,
            };
        }

        private static string ExtractPlaceholderText(PowerPoint.Slide slide, PowerPoint.PpPlaceholderType placeholderType)
        {
            try
            {
                foreach (PowerPoint.Shape shape in slide.Shapes)
                {
                    // Shapes without a text frame are skipped before PlaceholderFormat is read.
                    if (!shape.HasTextFrame.Equals(Microsoft.Office.Core.MsoTriState.msoTrue))
                    {
                        continue;
                    }

                    try
                    {
                        // Reading PlaceholderFormat on a shape that is not a placeholder raises a
                        // COMException. The inner catch swallows it, so the scan moves on to the
                        // next shape.
                        var shapeType = shape.PlaceholderFormat.Type;

                        if (shapeType == placeholderType)
                        {
                            return NormalizeText(shape.TextFrame.TextRange.Text);
                        }

                        // A title request also accepts a centered title placeholder, as used on
                        // title slides. The first matching shape in collection order wins.
                        if (placeholderType == PowerPoint.PpPlaceholderType.ppPlaceholderTitle &&
                            shapeType == PowerPoint.PpPlaceholderType.ppPlaceholderCenterTitle)
                        {
                            return NormalizeText(shape.TextFrame.TextRange.Text);
                        }
                    }
                    catch (System.Runtime.InteropServices.COMException)
                    {
                        // Ignore placeholders that cannot be interrogated.
                    }
                }
            }
            catch (System.Runtime.InteropServices.COMException)
            {
                // When a slide has no shapes or placeholders we may throw a COM exception. Since we're returning strings
                // simply return null instead.
            }

            // Reached when no shape matches, or when the outer catch absorbed a COM exception.
            return null;
        }

        private static string NormalizeText(string text)
        {
            // For example, "  Q3 Results " becomes "Q3 Results", while "   " or an empty string
            // becomes null, so blank placeholders read as absent.
            if (string.IsNullOrWhiteSpace(text))
            {
                return null;
            }

            return text.Trim();
        }
    }
}
