/*
 * Evaluates a compiled paragraph query against a cached paragraph, reaching into the paragraph's
 * parent text frame, paragraph format, default run format and runs. From converts a ParagraphWhere
 * once: it compiles string, text-frame, format, run and logical branches into their compiled forms
 * and passes numeric predicates through. Matches applies every set condition in turn and stops at
 * the first failure. MatchesIndex and MatchesParentTextFrameIndex test only a position, either the
 * paragraph's own or its text frame's, together with the $or and $and branches, so they need no
 * cached paragraph.
 */
using System;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    /// <summary>
    /// Compiled where condition for paragraph predicate matching.
    /// </summary>
    public sealed class CompiledParagraphWhere
    {
        /// <summary>
        /// Nested condition on the owning text frame; null when the query sets none.
        /// </summary>
        private readonly CompiledTextFrameWhere? _parentTextFrame;
        private readonly IntPredicate? _index;
        private readonly CompiledStringPredicate? _text;
        private readonly IntPredicate? _start;
        private readonly IntPredicate? _length;
        private readonly FloatPredicate? _boundLeft;
        private readonly FloatPredicate? _boundTop;
        private readonly FloatPredicate? _boundHeight;
        private readonly FloatPredicate? _boundWidth;
        private readonly CompiledParagraphFormatWhere? _paragraphFormat;
        private readonly CompiledRunFormatWhere? _defaultRunFormat;
        /// <summary>
        /// A single run condition. Matches requires that at least one run satisfy it, not every
        /// run.
        /// </summary>
        private readonly CompiledRunWhere? _runs;
        private readonly CompiledParagraphWhere[]? _or;
        private readonly CompiledParagraphWhere[]? _and;
        private readonly CompiledParagraphWhere? _not;

        private CompiledParagraphWhere(
            CompiledTextFrameWhere? parentTextFrame,
            IntPredicate? index,
            CompiledStringPredicate? text,
            IntPredicate? start,
            IntPredicate? length,
            FloatPredicate? boundLeft,
            FloatPredicate? boundTop,
            FloatPredicate? boundHeight,
            FloatPredicate? boundWidth,
            CompiledParagraphFormatWhere? paragraphFormat,
            CompiledRunFormatWhere? defaultRunFormat,
            CompiledRunWhere? runs,
            CompiledParagraphWhere[]? @or,
            CompiledParagraphWhere[]? @and,
            CompiledParagraphWhere? @not)
        {
            _parentTextFrame = parentTextFrame;
            _index = index;
            _text = text;
            _start = start;
            _length = length;
            _boundLeft = boundLeft;
            _boundTop = boundTop;
            _boundHeight = boundHeight;
            _boundWidth = boundWidth;
            _paragraphFormat = paragraphFormat;
            _defaultRunFormat = defaultRunFormat;
            _runs = runs;
            _or = @or;
            _and = @and;
            _not = @not;
        }

        /// <summary>
        /// Compile a ParagraphWhere into a CompiledParagraphWhere.
        /// </summary>
        public static CompiledParagraphWhere? From(ParagraphWhere? where)
        {
            if (where == null)
            {
                return null;
            }

            // Each nested From returns null for an absent sub-condition, so unset branches stay
            // null here and are skipped when matching.
            return new CompiledParagraphWhere(
                CompiledTextFrameWhere.From(@where.ParentTextFrame),
                @where.Index,
                @where.Text != null ? new CompiledStringPredicate(@where.Text) : null,
                @where.Start,
                @where.Length,
                @where.BoundLeft,
                @where.BoundTop,
                @where.BoundHeight,
                @where.BoundWidth,
                CompiledParagraphFormatWhere.From(@where.ParagraphFormat),
                CompiledRunFormatWhere.From(@where.DefaultRunFormat),
                CompiledRunWhere.From(@where.Runs),
                @where.Or != null ? Array.ConvertAll(@where.Or, w => From(w))! : null,
                @where.And != null ? Array.ConvertAll(@where.And, w => From(w))! : null,
                From(@where.Not));
        }

        /// <summary>
        /// Check if the given index matches (delegates to index predicate).
        /// </summary>
        public bool MatchesIndex(int index)
        {
            // Tests the position passed in by the caller rather than cache.Index, which is what
            // Matches uses. The $not branch is not consulted here.
            if (_index != null && !_index.Matches(index))
            {
                return false;
            }

            if (_or != null)
            {
                // An empty or all-null $or never sets matched and rejects the index, while null
                // $and entries are simply skipped.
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
                    if (sub != null && !sub.MatchesIndex(index)) return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Check if the given parent text frame index matches (for path-based filtering).
        /// </summary>
        public bool MatchesParentTextFrameIndex(int index)
        {
            // Delegates to the text-frame condition's own index check, then recurses through $or
            // and $and with this same method, so nested branches are also filtered by the frame
            // position.
            if (_parentTextFrame != null && !_parentTextFrame.MatchesIndex(index))
            {
                return false;
            }

            if (_or != null)
            {
                bool matched = false;
                foreach (var sub in _or)
                {
                    if (sub != null && sub.MatchesParentTextFrameIndex(index)) { matched = true; break; }
                }
                if (!matched) return false;
            }

            if (_and != null)
            {
                foreach (var sub in _and)
                {
                    if (sub != null && !sub.MatchesParentTextFrameIndex(index)) return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Check if the given paragraph cache matches all predicates.
        /// </summary>
        public bool Matches(ICachedParagraph cache)
        {
            // A parent text-frame condition fails the paragraph when the cache has no parent
            // frame, rather than being skipped.
            if (_parentTextFrame != null)
            {
                var parentCache = cache.ParentTextFrame;
                if (parentCache == null)
                    return false;

                if (!_parentTextFrame.Matches(parentCache))
                    return false;
            }

            // Here the index predicate reads the paragraph's cached Index.
            if (_index != null && !_index.Matches(cache.Index))
                return false;

            if (_text != null && !_text.Matches(cache.Text))
                return false;

            if (_start != null && !_start.Matches(cache.Start))
                return false;

            if (_length != null && !_length.Matches(cache.Length))
                return false;

            if (_boundLeft != null && !_boundLeft.Matches(cache.BoundLeft))
                return false;

            if (_boundTop != null && !_boundTop.Matches(cache.BoundTop))
                return false;

            if (_boundHeight != null && !_boundHeight.Matches(cache.BoundHeight))
                return false;

            if (_boundWidth != null && !_boundWidth.Matches(cache.BoundWidth))
                return false;

            // Paragraph and default run formats follow the same rule: when a condition is set and
            // the cached format is missing, the paragraph fails.
            if (_paragraphFormat != null)
            {
                var formatCache = cache.ParagraphFormat;
                if (formatCache == null)
                    return false;

                if (!_paragraphFormat.Matches(formatCache))
                    return false;
            }

            if (_defaultRunFormat != null)
            {
                var runFormatCache = cache.DefaultRunFormat;
                if (runFormatCache == null)
                    return false;

                if (!_defaultRunFormat.Matches(runFormatCache))
                    return false;
            }

            if (_runs != null)
            {
                var runs = cache.Runs;
                if (runs == null)
                    return false;

                bool runMatched = false;
                // runIndex is the zero-based position in cache.Runs. It also advances past null
                // runs, so positions stay aligned with the enumeration.
                int runIndex = 0;
                foreach (var run in runs)
                {
                    // A run counts only if both its position and its contents match. For example,
                    // with runs r0, r1 and r2 and an index condition that accepts only 1, r0 fails
                    // on position, then r1 is tested by Matches, and if it passes the loop stops.
                    if (run != null && _runs.MatchesIndex(runIndex) && _runs.Matches(run))
                    {
                        runMatched = true;
                        break;
                    }
                    runIndex++;
                }

                // When no run qualifies, including when the run list is empty, the paragraph
                // fails.
                if (!runMatched)
                    return false;
            }

            // $or needs one non-null entry to match, $and needs every non-null entry to match, and
            // $not rejects the paragraph when its sub-condition matches.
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

            if (_not != null && _not.Matches(cache))
                return false;

            return true;
        }
    }
}
