/*
 * Turns a deserialized ParagraphFormatWhere into a matcher and evaluates it against a cached
 * paragraph format. From builds the tree once. It wraps string conditions in
 * CompiledStringPredicate, passes numeric and boolean predicates through unchanged, and compiles
 * the bullet, $or, $and and $not branches recursively. Matches treats every set field as a
 * required condition and returns false at the first one that fails, checking scalar fields first,
 * then the bullet format, then $or, $and and $not. MatchesIndex is a narrower check that walks
 * only the $or and $and branches.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    /// <summary>
    /// Compiled paragraph-format where for predicate matching.
    /// </summary>
    public sealed class CompiledParagraphFormatWhere
    {
        /// <summary>
        /// Each field is null when the query did not set it, and a null field is skipped during
        /// matching rather than counted as a failure.
        /// </summary>
        private readonly CompiledStringPredicate? _alignment;
        private readonly FloatPredicate? _spaceBefore;
        private readonly FloatPredicate? _spaceAfter;
        private readonly FloatPredicate? _spaceWithin;
        private readonly IntPredicate? _indentLevel;
        private readonly FloatPredicate? _firstLineIndent;
        private readonly FloatPredicate? _leftIndent;
        private readonly FloatPredicate? _rightIndent;
        private readonly BoolPredicate? _wordWrap;
        private readonly BoolPredicate? _hangingPunctuation;
        private readonly BoolPredicate? _farEastLineBreakControl;
        private readonly BoolPredicate? _lineRuleBefore;
        private readonly BoolPredicate? _lineRuleAfter;
        private readonly BoolPredicate? _lineRuleWithin;
        private readonly CompiledStringPredicate? _textDirection;
        private readonly CompiledStringPredicate? _baseLineAlignment;
        private readonly CompiledBulletFormatWhere? _bulletFormat;
        /// <summary>
        /// Sub-conditions for the logical operators. These arrays can hold null entries when the
        /// source arrays did, and both matching methods skip those entries.
        /// </summary>
        private readonly CompiledParagraphFormatWhere[]? _or;
        private readonly CompiledParagraphFormatWhere[]? _and;
        private readonly CompiledParagraphFormatWhere? _not;

        private CompiledParagraphFormatWhere(
            CompiledStringPredicate? alignment,
            FloatPredicate? spaceBefore,
            FloatPredicate? spaceAfter,
            FloatPredicate? spaceWithin,
            IntPredicate? indentLevel,
            FloatPredicate? firstLineIndent,
            FloatPredicate? leftIndent,
            FloatPredicate? rightIndent,
            BoolPredicate? wordWrap,
            BoolPredicate? hangingPunctuation,
            BoolPredicate? farEastLineBreakControl,
            BoolPredicate? lineRuleBefore,
            BoolPredicate? lineRuleAfter,
            BoolPredicate? lineRuleWithin,
            CompiledStringPredicate? textDirection,
            CompiledStringPredicate? baseLineAlignment,
            CompiledBulletFormatWhere? bulletFormat,
            CompiledParagraphFormatWhere[]? or,
            CompiledParagraphFormatWhere[]? and,
            CompiledParagraphFormatWhere? not)
        {
            _alignment = alignment;
            _spaceBefore = spaceBefore;
            _spaceAfter = spaceAfter;
            _spaceWithin = spaceWithin;
            _indentLevel = indentLevel;
            _firstLineIndent = firstLineIndent;
            _leftIndent = leftIndent;
            _rightIndent = rightIndent;
            _wordWrap = wordWrap;
            _hangingPunctuation = hangingPunctuation;
            _farEastLineBreakControl = farEastLineBreakControl;
            _lineRuleBefore = lineRuleBefore;
            _lineRuleAfter = lineRuleAfter;
            _lineRuleWithin = lineRuleWithin;
            _textDirection = textDirection;
            _baseLineAlignment = baseLineAlignment;
            _bulletFormat = bulletFormat;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// Compile a ParagraphFormatWhere into a CompiledParagraphFormatWhere.
        /// </summary>
        public static CompiledParagraphFormatWhere? From(ParagraphFormatWhere? where)
        {
            // An absent condition compiles to null, so an unset nested branch leaves its field
            // null and is skipped when matching.
            if (where == null)
            {
                return null;
            }

            // Array.ConvertAll keeps the source length and positions, so a null source element
            // becomes a null entry; the ! only silences the nullable warning.
            return new CompiledParagraphFormatWhere(
                @where.Alignment != null ? new CompiledStringPredicate(@where.Alignment) : null,
                @where.SpaceBefore,
                @where.SpaceAfter,
                @where.SpaceWithin,
                @where.IndentLevel,
                @where.FirstLineIndent,
                @where.LeftIndent,
                @where.RightIndent,
                @where.WordWrap,
                @where.HangingPunctuation,
                @where.FarEastLineBreakControl,
                @where.LineRuleBefore,
                @where.LineRuleAfter,
                @where.LineRuleWithin,
                @where.TextDirection != null ? new CompiledStringPredicate(@where.TextDirection) : null,
                @where.BaseLineAlignment != null ? new CompiledStringPredicate(@where.BaseLineAlignment) : null,
                CompiledBulletFormatWhere.From(@where.BulletFormat),
                @where.Or != null ? Array.ConvertAll(@where.Or, w => From(w))! : null,
                @where.And != null ? Array.ConvertAll(@where.And, w => From(w))! : null,
                From(@where.Not));
        }

        /// <summary>
        /// Check if the given index matches logical operators (for range selection).
        /// </summary>
        public bool MatchesIndex(int index)
        {
            // This type has no index predicate of its own, so with no $or or $and it accepts every
            // index, and the $not branch plays no part here.
            if (_or != null)
            {
                // An $or that is empty or holds only null entries never sets matched, so it
                // rejects the index.
                bool matched = false;
                foreach (var sub in _or)
                {
                    if (sub != null && sub.MatchesIndex(index)) { matched = true; break; }
                }
                if (!matched) return false;
            }

            if (_and != null)
            {
                foreach (var sub in _and)
                {
                    // Null $and entries are skipped, so an empty or all-null $and accepts the
                    // index.
                    if (sub != null && !sub.MatchesIndex(index)) return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Check if the given paragraph format cache matches all predicates.
        /// </summary>
        public bool Matches(ICachedParagraphFormat cache)
        {
            // Enum properties are compared by their ToString names. A missing value reaches the
            // string predicate as null, and CompiledStringPredicate decides whether that passes.
            if (_alignment != null && !_alignment.Matches(cache.Alignment?.ToString()))
                return false;

            if (_spaceBefore != null && !_spaceBefore.Matches(cache.SpaceBefore))
                return false;

            if (_spaceAfter != null && !_spaceAfter.Matches(cache.SpaceAfter))
                return false;

            if (_spaceWithin != null && !_spaceWithin.Matches(cache.SpaceWithin))
                return false;

            if (_indentLevel != null && !_indentLevel.Matches(cache.IndentLevel))
                return false;

            if (_firstLineIndent != null && !_firstLineIndent.Matches(cache.FirstLineIndent))
                return false;

            if (_leftIndent != null && !_leftIndent.Matches(cache.LeftIndent))
                return false;

            if (_rightIndent != null && !_rightIndent.Matches(cache.RightIndent))
                return false;

            if (_wordWrap != null && !_wordWrap.Matches(cache.WordWrap))
                return false;

            if (_hangingPunctuation != null && !_hangingPunctuation.Matches(cache.HangingPunctuation))
                return false;

            if (_farEastLineBreakControl != null && !_farEastLineBreakControl.Matches(cache.FarEastLineBreakControl))
                return false;

            if (_lineRuleBefore != null && !_lineRuleBefore.Matches(cache.LineRuleBefore))
                return false;

            if (_lineRuleAfter != null && !_lineRuleAfter.Matches(cache.LineRuleAfter))
                return false;

            if (_lineRuleWithin != null && !_lineRuleWithin.Matches(cache.LineRuleWithin))
                return false;

            if (_textDirection != null && !_textDirection.Matches(cache.TextDirection?.ToString()))
                return false;

            if (_baseLineAlignment != null && !_baseLineAlignment.Matches(cache.BaseLineAlignment?.ToString()))
                return false;

            // A bullet-format condition needs a bullet format to test, so when the cache has none
            // the whole format fails instead of the condition being skipped.
            if (_bulletFormat != null)
            {
                var bulletCache = cache.BulletFormat;
                if (bulletCache == null)
                    return false;

                if (!_bulletFormat.Matches(bulletCache))
                    return false;
            }

            // At least one non-null $or entry must match. For example, with entries A and B, A
            // failing and B matching sets orMatched and stops the loop, so later entries are not
            // evaluated.
            if (_or != null)
            {
                bool orMatched = false;
                foreach (var sub in _or)
                {
                    if (sub != null && sub.Matches(cache)) { orMatched = true; break; }
                }
                if (!orMatched) return false;
            }

            if (_and != null)
            {
                foreach (var sub in _and)
                {
                    if (sub != null && !sub.Matches(cache)) return false;
                }
            }

            // $not rejects the format when its whole sub-condition matches, and it is checked only
            // after all positive conditions have passed.
            if (_not != null && _not.Matches(cache))
                return false;

            // Reaching this line means every set condition held, so a compiled condition with no
            // fields set matches any format.
            return true;
        }
    }
}
