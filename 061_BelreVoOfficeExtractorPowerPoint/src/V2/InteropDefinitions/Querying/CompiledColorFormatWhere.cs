/*
 * Compiled counterpart of ColorFormatWhere that tests a cached color format. From builds the node
 * once: it wraps the RGB, type and theme color index predicates as string predicates, passes the
 * brightness and tint/shade float predicates through, and compiles "$or", "$and" and "$not"
 * children recursively. Matches checks the fields and then the combinators, stopping at the first
 * failure. MatchesIndex walks only the "$or"/"$and" structure to decide whether a position number
 * is accepted.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    public sealed class CompiledColorFormatWhere
    {
        private readonly CompiledStringPredicate _rgb;
        private readonly CompiledStringPredicate _type;
        private readonly CompiledStringPredicate _themeColorIndex;
        private readonly FloatPredicate _brightness;
        private readonly FloatPredicate _tintAndShade;

        /// <summary>
        /// These arrays may hold nulls, which come position for position from null entries in the
        /// parsed arrays; matching skips them.
        /// </summary>
        private readonly CompiledColorFormatWhere[] _or;
        private readonly CompiledColorFormatWhere[] _and;
        private readonly CompiledColorFormatWhere _not;

        private CompiledColorFormatWhere(CompiledStringPredicate rgb, CompiledStringPredicate type, CompiledStringPredicate themeColorIndex, FloatPredicate brightness, FloatPredicate tintAndShade, CompiledColorFormatWhere[] or, CompiledColorFormatWhere[] and, CompiledColorFormatWhere not)
        {
            _rgb = rgb;
            _type = type;
            _themeColorIndex = themeColorIndex;
            _brightness = brightness;
            _tintAndShade = tintAndShade;
            _or = or;
            _and = and;
            _not = not;
        }

        public static CompiledColorFormatWhere From(ColorFormatWhere where)
        {
            // A null query compiles to null, which every field here reads as no condition.
            if (where == null)
            {
                return null;
            }

            var rgb = where.Rgb != null ? new CompiledStringPredicate(where.Rgb) : null;
            var type = where.Type != null ? new CompiledStringPredicate(where.Type) : null;
            var themeColorIndex = where.ThemeColorIndex != null ? new CompiledStringPredicate(where.ThemeColorIndex) : null;
            var brightness = where.Brightness;
            var tintAndShade = where.TintAndShade;

            var or = where.Or == null ? null : Array.ConvertAll(where.Or, w => From(w));
            var and = where.And == null ? null : Array.ConvertAll(where.And, w => From(w));

            var not = From(where.Not);

            return new CompiledColorFormatWhere(rgb, type, themeColorIndex, brightness, tintAndShade, or, and, not);
        }

        /// <summary>Returns true if this node (or any ancestor in the AND/OR tree) has a predicate matching <paramref name="index"/>.</summary>
        public bool MatchesIndex(int index)
        {
            // Field predicates and _not play no part here. A node with no combinators accepts
            // every index, an empty or all-null "$or" rejects every index, and null "$and" entries
            // are skipped. Example: "$or" [null, leaf] accepts any index because the leaf returns
            // true.
            if (_or != null)
            {
                bool matched = false;
                foreach (var child in _or)
                {
                    if (child != null && child.MatchesIndex(index))
                    {
                        matched = true;
                        break;
                    }
                }

                if (!matched)
                {
                    return false;
                }
            }

            if (_and != null)
            {
                foreach (var child in _and)
                {
                    if (child != null && !child.MatchesIndex(index))
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// A node with every field null returns true without reading the cache.
        /// </summary>
        public bool Matches(ICachedColorFormat cache)
        {
            if (_rgb != null && !_rgb.Matches(cache.Rgb))
            {
                return false;
            }

            // Type and ThemeColorIndex are nullable values tested as text: null when absent,
            // otherwise their ToString output.
            if (_type != null)
            {
                var typeValue = cache.Type;
                var t = typeValue == null ? null : typeValue.Value.ToString();
                if (!_type.Matches(t))
                {
                    return false;
                }
            }

            if (_themeColorIndex != null)
            {
                var idx = cache.ThemeColorIndex;
                var s = idx == null ? null : idx.Value.ToString();
                if (!_themeColorIndex.Matches(s))
                {
                    return false;
                }
            }

            // Brightness and tint/shade go to the float predicates without conversion.
            if (_brightness != null && !_brightness.Matches(cache.Brightness))
            {
                return false;
            }

            if (_tintAndShade != null && !_tintAndShade.Matches(cache.TintAndShade))
            {
                return false;
            }

            // At least one non-null "$or" child must match; an empty or all-null array fails.
            if (_or != null)
            {
                bool matched = false;
                foreach (var child in _or)
                {
                    if (child != null && child.Matches(cache))
                    {
                        matched = true;
                        break;
                    }
                }

                if (!matched)
                {
                    return false;
                }
            }

            if (_and != null)
            {
                foreach (var child in _and)
                {
                    if (child != null && !child.Matches(cache))
                    {
                        return false;
                    }
                }
            }

            // Fails when the "$not" child matches, so "$not" excludes the colors it describes.
            if (_not != null && _not.Matches(cache))
            {
                return false;
            }

            return true;
        }
    }
}
