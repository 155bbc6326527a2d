/*
 * Describes a filter over a picture's format settings as a query tree bound from JSON, and turns
 * it into a matcher that cannot change. PictureFormatWhere is what JSON deserializes into: one
 * predicate per property, a nested crop filter, and $or/$and/$not branches of the same type, with
 * unrecognised keys kept aside. CompiledPictureFormatWhere.From walks that tree once, wrapping the
 * string predicates in CompiledStringPredicate and compiling the crop filter and every branch
 * recursively. Matches then tests an ICachedPictureFormat against the set predicates, the crop
 * filter and finally the branches, returning false at the first failure.
 */
using System;
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public class PictureFormatWhere : IQueryNode
    {
        /// <summary>
        /// A predicate left null sets no condition on its property; Brightness through CropBottom
        /// are handed to the cached float values unchanged at compile time.
        /// </summary>
        public FloatPredicate? Brightness { get; set; }
        public FloatPredicate? Contrast { get; set; }
        public FloatPredicate? CropLeft { get; set; }
        public FloatPredicate? CropTop { get; set; }
        public FloatPredicate? CropRight { get; set; }
        public FloatPredicate? CropBottom { get; set; }
        public StringPredicate? ColorType { get; set; }
        public StringPredicate? TransparencyColor { get; set; }
        public BoolPredicate? TransparentBackground { get; set; }

        /// <summary>
        /// Nested filter on the cached Crop object; when it is set, a picture whose cache has no
        /// Crop fails to match.
        /// </summary>
        public CropWhere? Crop { get; set; }

        [JsonProperty("$or")]
        public PictureFormatWhere[]? Or { get; set; }

        [JsonProperty("$and")]
        public PictureFormatWhere[]? And { get; set; }

        [JsonProperty("$not")]
        public PictureFormatWhere? Not { get; set; }

        /// <summary>
        /// Receives every JSON key that maps to no property here, so unsupported field names are
        /// kept instead of being silently lost.
        /// </summary>
        [JsonExtensionData]
        public Dictionary<string, JToken>? UnknownProperties { get; set; }

        /// <summary>
        /// Yields only nested query nodes, never the scalar predicates, each with a path label; Or
        /// and And entries keep their array index, so Or = [a, null, b] gives $or[0] and $or[2].
        /// </summary>
        IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
        {
            if (Crop != null)
                yield return ("crop", Crop);
            if (Or != null)
                for (var i = 0; i < Or.Length; i++)
                    if (Or[i] != null!)
                        yield return ($"$or[{i}]", Or[i]);
            if (And != null)
                for (var i = 0; i < And.Length; i++)
                    if (And[i] != null!)
                        yield return ($"$and[{i}]", And[i]);
            if (Not != null)
                yield return ("$not", Not);
        }
    }

    /// <summary>
    /// Compiled form of PictureFormatWhere with readonly fields; the private constructor means
    /// instances come only from From.
    /// </summary>
    public sealed class CompiledPictureFormatWhere
    {
        private readonly FloatPredicate? _brightness;
        private readonly FloatPredicate? _contrast;
        private readonly FloatPredicate? _cropLeft;
        private readonly FloatPredicate? _cropTop;
        private readonly FloatPredicate? _cropRight;
        private readonly FloatPredicate? _cropBottom;
        private readonly CompiledStringPredicate? _colorType;
        private readonly CompiledStringPredicate? _transparencyColor;
        private readonly BoolPredicate? _transparentBackground;

        private readonly CompiledCropWhere? _crop;

        private readonly CompiledPictureFormatWhere[]? _or;
        private readonly CompiledPictureFormatWhere[]? _and;
        private readonly CompiledPictureFormatWhere? _not;

        private CompiledPictureFormatWhere(FloatPredicate? brightness, FloatPredicate? contrast, FloatPredicate? cropLeft, FloatPredicate? cropTop, FloatPredicate? cropRight, FloatPredicate? cropBottom, CompiledStringPredicate? colorType, CompiledStringPredicate? transparencyColor, BoolPredicate? transparentBackground, CompiledCropWhere? crop, CompiledPictureFormatWhere[]? or, CompiledPictureFormatWhere[]? and, CompiledPictureFormatWhere? not)
        {
            _brightness = brightness;
            _contrast = contrast;
            _cropLeft = cropLeft;
            _cropTop = cropTop;
            _cropRight = cropRight;
            _cropBottom = cropBottom;
            _colorType = colorType;
            _transparencyColor = transparencyColor;
            _transparentBackground = transparentBackground;

            _crop = crop;

            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// Returns null for null input, so an optional filter can be passed straight through. A
        /// null element in Or or And compiles to a null entry, because From(null) is null and the !
        /// only silences the nullable warning; the match methods skip such entries.
        /// </summary>
        public static CompiledPictureFormatWhere? From(PictureFormatWhere? where)
        {
            if (where == null)
                return null;

            return new CompiledPictureFormatWhere(
                brightness: where.Brightness,
                contrast: where.Contrast,
                cropLeft: where.CropLeft,
                cropTop: where.CropTop,
                cropRight: where.CropRight,
                cropBottom: where.CropBottom,
                colorType: where.ColorType != null ? new CompiledStringPredicate(where.ColorType) : null,
                transparencyColor: where.TransparencyColor != null ? new CompiledStringPredicate(where.TransparencyColor) : null,
                transparentBackground: where.TransparentBackground,
                crop: CompiledCropWhere.From(where.Crop),
                or: where.Or != null ? Array.ConvertAll(where.Or, w => From(w)!) : null,
                and: where.And != null ? Array.ConvertAll(where.And, w => From(w)!) : null,
                not: From(where.Not));
        }

        /// <summary>
        /// Evaluates only the $or and $and branches against an index; field predicates, crop and
        /// $not are not consulted, so a node with no branches returns true for every index.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            if (this._or != null)
            {
                var matchedOr = false;
                foreach (var subWhere in this._or)
                    if (subWhere != null && subWhere.MatchesIndex(index))
                    {
                        matchedOr = true;
                        break;
                    }

                if (!matchedOr)
                    return false;
            }

            if (this._and != null)
            {
                foreach (var subWhere in this._and)
                    if (subWhere != null && !subWhere.MatchesIndex(index))
                        return false;
            }

            return true;
        }

        public bool Matches(ICachedPictureFormat cache)
        {
            // Field predicates run first and each failure returns false at once, so the crop and
            // branch checks are never reached for such a picture.
            if (_brightness != null && !_brightness.Matches(cache.Brightness))
                return false;
            if (_contrast != null && !_contrast.Matches(cache.Contrast))
                return false;
            if (_cropLeft != null && !_cropLeft.Matches(cache.CropLeft))
                return false;
            if (_cropTop != null && !_cropTop.Matches(cache.CropTop))
                return false;
            if (_cropRight != null && !_cropRight.Matches(cache.CropRight))
                return false;
            if (_cropBottom != null && !_cropBottom.Matches(cache.CropBottom))
                return false;
            // ColorType is turned into its string form, or null when the cache holds none, before
            // the string predicate sees it.
            if (_colorType != null && !_colorType.Matches(cache.ColorType?.ToString()))
                return false;
            if (_transparencyColor != null && !_transparencyColor.Matches(cache.TransparencyColor))
                return false;
            if (_transparentBackground != null && !_transparentBackground.Matches(cache.TransparentBackground))
                return false;

            if (_crop != null)
            {
                // Read once into a local so that the null check and the match use the same value.
                var crop = cache.Crop;
                if (crop == null || !_crop.Matches(crop))
                    return false;
            }

            // An $or branch needs at least one non-null entry that matches; an empty array, or one
            // holding only nulls, leaves matchedOr false and rejects the picture. Example: Or =
            // [null, x] with x failing returns false.
            if (this._or != null)
            {
                var matchedOr = false;
                foreach (var subWhere in this._or)
                    if (subWhere != null && subWhere.Matches(cache))
                    {
                        matchedOr = true;
                        break;
                    }

                if (!matchedOr)
                    return false;
            }

            // Every non-null $and entry must match; an empty array, or one of only nulls, adds no
            // condition.
            if (this._and != null)
            {
                foreach (var subWhere in this._and)
                    if (subWhere != null && !subWhere.Matches(cache))
                        return false;
            }

            // $not rejects the picture when its whole sub-filter, including that sub-filter's own
            // branches, matches.
            if (this._not != null && this._not.Matches(cache))
                return false;

            return true;
        }
    }
}
