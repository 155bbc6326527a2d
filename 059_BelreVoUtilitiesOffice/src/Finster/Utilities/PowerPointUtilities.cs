/*
 * Holds per-batch registries that map names chosen in a request to slides and shapes of one
 * presentation, and resolves request references against them. It also provides static helpers for
 * colours, inches and font formatting. Lookups check the registry first, then treat the name as a
 * numeric PowerPoint ID and scan the presentation. Slide lookup also accepts a "number#suffix"
 * form, which is registered on first use. At the end of a batch the FillIn methods copy both
 * registries into the result, converting each entry to real IDs.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using Newtonsoft.Json;
using BelreVo.Utilities.Office.Finster.Interfaces;
using BelreVo.Utilities.Office.Finster.JsonTypes;
using BelreVo.Utilities.Office.Finster.Operations;
using BelreVo.Utilities.Office.Finster.Types;
using BelreVo.Utilities.Office.PowerPoint;

namespace BelreVo.Utilities.Office.Finster.Utilities
{
    internal class PowerPointUtilities
    {
        private readonly Presentation _presentation;
        /// <summary>
        /// Keyed by request names. Slide names that parse as integers are never stored, but shape
        /// names of any form can be.
        /// </summary>
        private readonly Dictionary<string, Shape> _finsterShapes = new Dictionary<string, Shape>();
        private readonly Dictionary<string, Slide> _finsterSlides = new Dictionary<string, Slide>();
        private readonly ChartCreateMethod _chartCreateMethod;

        public PowerPointUtilities(Presentation presentation, ChartCreateMethod chartCreateMethod)
        {
            _presentation = presentation;
            _chartCreateMethod = chartCreateMethod;
        }

        public Presentation GetPresentation => _presentation;

        public ChartCreateMethod ChartCreateMethod => _chartCreateMethod;

        /// <summary>
        /// Throws ArgumentException when the name is neither registered nor a numeric Id found on
        /// the resolved slide. The numeric fallback needs the slide to resolve, and GetSlide throws
        /// its own ArgumentException when it does not.
        /// </summary>
        public Shape GetShape(SlideModification slideModification, string name)
        {
            if (_finsterShapes.TryGetValue(name, out var shape))
            {
                return shape;
            }

            // Fall back to trying to interpret the name as a raw integer if present, meaning that
            // it's an immutable shape ID that was returned from a previous FP call
            if (int.TryParse(name, out var numericId))
            {
                var slide = GetSlide(slideModification);
                var res = FindShapeById(slide, numericId);
                if (res != null)
                {
                    return res;
                }
            }

            throw new ArgumentException($"Shape ID {name} does not exist");
        }

        /// <summary>
        /// Depends on the ArgumentException thrown by both GetShape and GetSlide, so an
        /// unresolvable slide also yields false. Other exception types still propagate.
        /// </summary>
        public bool ShapeExists(SlideModification slideModification, string name)
        {
            try
            {
                GetShape(slideModification, name);
                return true;
            }
            catch (ArgumentException)
            {
                return false;
            }
        }

        /// <summary>
        /// Rejects a name that is already registered; UpdateShape overwrites instead.
        /// </summary>
        public void AddShape(string name, Shape shape)
        {
            if (_finsterShapes.ContainsKey(name))
            {
                throw new ArgumentException($"Shape ID {name} already exists");
            }

            _finsterShapes.Add(name, shape);
        }

        public void UpdateShape(string name, Shape shape)
        {
            _finsterShapes[name] = shape;
        }

        public void DeleteShape(string name)
        {
            _finsterShapes.Remove(name);
        }

        /// <summary>
        /// Resolves a slide in this order: by 0-based Index when Id is empty, then registered name,
        /// then numeric SlideID, then the number before '#'. For example, "256#copy" is neither
        /// registered nor an integer, so slide 256 is looked up and stored as "256#copy" for later
        /// calls.
        /// </summary>
        public Slide GetSlide(SlideModification slideDefinition)
        {
            if (string.IsNullOrEmpty(slideDefinition.Id))
            {
                try
                {
                    // Slides is 1-based, so Index 2 reads Slides[3]. Any failure is rethrown as
                    // ArgumentException so callers see one exception type.
                    return _presentation.Slides[slideDefinition.Index + 1];
                }
                catch (Exception)
                {
                    throw new ArgumentException($"Slide with index {slideDefinition.Index} does not exist");
                }
            }

            // First, we try the pseudo-IDs we've created for slides that are set to be created by the request, but not created
            if (_finsterSlides.TryGetValue(slideDefinition.Id, out var slide))
            {
                return slide;
            }

            // Often we will already be dealing with the real slide ID
            if (int.TryParse(slideDefinition.Id, out var numericId))
            {
                slide = FindSlideById(numericId);
                if (slide != null)
                {
                    return slide;
                }
            }

            // In the case of a duplicate slide, the action will be accompanied with a new pseudo-id to be created.
            // We need to extract the old ID to do the search on, in that case.
            var parts = slideDefinition.Id.Split('#');
            if (parts.Length > 0)
            {
                if (int.TryParse(parts[0], out var mostRecentId))
                {
                    slide = FindSlideById(mostRecentId);
                    if (slide != null)
                    {
                        AddSlide(slideDefinition.Id, slide);

                        return slide;
                    }
                }
            }

            throw new ArgumentException($"Slide ID {slideDefinition.Id} does not exist");
        }

        /// <summary>
        /// Names that parse as integers are ignored, because GetSlide finds them by scanning real
        /// SlideIDs. This means they never appear in MappedSlideIds.
        /// </summary>
        public void AddSlide(string name, Slide slide)
        {
            if (int.TryParse(name, out _))
            {
                return;
            }
            if (_finsterSlides.ContainsKey(name))
            {
                throw new ArgumentException($"Slide ID {name} already exists");
            }

            _finsterSlides.Add(name, slide);
        }

        public void DeleteSlide(string name)
        {
            _finsterSlides.Remove(name);
        }

        /// <summary>
        /// Accepts hex with or without a leading '#', checks the digits as hex, then converts to
        /// the byte order used by Office colour RGB values. For example, "FF0000" becomes
        /// "#FF0000", then ARGB 0xFFFF0000, then 0x0000FF (255). An empty string reaches
        /// Substring(1) and throws ArgumentOutOfRangeException.
        /// </summary>
        public static int ParseColor(string color)
        {
            if (color.Length > 0 && color[0] != '#')
            {
                color = '#' + color;
            }

            if (!int.TryParse(color.Substring(1),
                NumberStyles.HexNumber,
                CultureInfo.InvariantCulture,
                out _))
            {
                throw new ArgumentException($"Expected color {color} to be in hex");
            }

            var c = ColorTranslator.FromHtml(color).ToArgb();

            return RGBToBGR(c);
        }

        /// <summary>
        /// Converts at 72 points per inch, so 1.5 becomes 108. A value of exactly -1 is returned
        /// unchanged.
        /// </summary>
        public static float InchesToPoints(float inches)
        {
            if (inches == -1f)
            {
                return inches;
            }
            return inches * 72f;
        }

        /// <summary>
        /// Swaps the red and blue bytes and drops alpha: 0xFF112233 becomes 0x332211.
        /// </summary>
        private static int RGBToBGR(int rgb)
        {
            var r = (rgb & 0xff0000) >> 16;
            var g = (rgb & 0x00ff00) >> 8;
            var b = (rgb & 0x0000ff);

            return (b << 16) + (g << 8) + r;
        }

        /// <summary>
        /// Applies only the properties the operation sets; null or empty fields leave the range's
        /// current formatting untouched.
        /// </summary>
        public static void ApplyTextFormatting(TextRange range, ShapeModification op)
        {
            if (!string.IsNullOrEmpty(op.FontFamily))
            {
                range.Font.Name = op.FontFamily;
            }

            if (op.FontSize != null)
            {
                range.Font.Size = op.FontSize.Value;
            }

            if (!string.IsNullOrEmpty(op.TextColor))
            {
                range.Font.Color.RGB = ParseColor(op.TextColor);
            }

            // Don't worry about argument checks because of the == null checks
            if (op.Bold != null)
            {
                range.Font.Bold = op.Bold.TriState();
            }

            if (op.Italic != null)
            {
                range.Font.Italic = op.Italic.TriState();
            }
        }

        /// <summary>
        /// Same rule as the overload above. AllCaps uppercases the characters themselves rather
        /// than setting a font flag, and false or absent does not change the case back.
        /// </summary>
        public static void ApplyTextFormatting(TextRange range, FontDefinition op)
        {
            if (!string.IsNullOrEmpty(op.Name))
            {
                range.Font.Name = op.Name;
            }

            if (op.Size != null)
            {
                range.Font.Size = op.Size.Value;
            }

            if (!string.IsNullOrEmpty(op.Color))
            {
                range.Font.Color.RGB = ParseColor(op.Color);
            }

            // Don't worry about argument checks because of the == null checks
            if (op.Bold != null)
            {
                range.Font.Bold = op.Bold.TriState();
            }

            if (op.Italic != null)
            {
                range.Font.Italic = op.Italic.TriState();
            }

            if (op.AllCaps.Optional(false))
            {
                range.ChangeCase(PpChangeCase.ppCaseUpper);
            }
        }

        /// <summary>
        /// Clears the target first. Each value is read from the live slide's SlideID at the moment
        /// this is called.
        /// </summary>
        public void FillInSlideIdMappings(Dictionary<string, int> mappings)
        {
            mappings.Clear();
            foreach (var pair in _finsterSlides)
            {
                mappings.Add(pair.Key, pair.Value.SlideID);
            }
        }

        /// <summary>
        /// Clears the target, then records each registered shape's Id together with its slide's
        /// SlideID. A shape with no Slide ancestor throws.
        /// </summary>
        public void FillInShapeIdMappings(Dictionary<string, ShapeLocation> mappings)
        {
            mappings.Clear();
            foreach (var pair in _finsterShapes)
            {
                mappings.Add(pair.Key, new ShapeLocation(pair.Value.Id, GetSlideIdForShape(pair.Value)));
            }
        }

        /// <summary>
        /// Follows the Parent chain upward until it reaches a Slide, throwing ArgumentException if
        /// the chain ends in null first.
        /// </summary>
        public static int GetSlideIdForShape(Shape shape)
        {
            var current = shape.Parent;
            while (!(current is Slide))
            {
                if (current == null)
                {
                    throw new ArgumentException($"Couldn't locate parent Slide for shape {shape.Id}");
                }
                current = current.Parent;
            }
            return current.SlideID;
        }

        /// <summary>
        /// Linear scan of the slide's shapes by numeric Id; returns null when there is no match.
        /// </summary>
        private Shape FindShapeById(Slide slide, int id)
        {
            var shapes = slide.Shapes;

            foreach (Shape shape in shapes)
            {
                if (shape.Id == id)
                {
                    return shape;
                }
            }
            return null;
        }

        /// <summary>
        /// Linear scan of every slide by SlideID; returns null when there is no match.
        /// </summary>
        private Slide FindSlideById(int id)
        {
            var slides = _presentation.Slides;

            foreach (Slide slide in slides)
            {
                if (slide.SlideID == id)
                {
                    return slide;
                }
            }
            return null;
        }
    }
}
