/*
 * Evaluates a headers-and-footers filter against a cached set of slide header/footer values. From
 * converts a HeadersFootersWhere once: it keeps the title-slide bool predicate, compiles each of
 * the four part filters through CompiledHeaderFooterWhere.From, and compiles the $or, $and and
 * $not branches recursively. Matches checks the title-slide flag first, then each part filter that
 * is set against the matching cached part, then the logical branches. MatchesIndex applies only
 * the $or/$and combination to an index. Every field is set once in the private constructor, so a
 * compiled filter can be reused for many cached objects.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    /// <summary>
    /// Compiled (optimized) version of HeadersFootersWhere.
    /// </summary>
    public sealed class CompiledHeadersFootersWhere
    {
        /// <summary>
        /// This field is null when the source filter omitted the condition, and Matches skips a
        /// null field.
        /// </summary>
        private readonly BoolPredicate? _displayOnTitleSlide;
        /// <summary>
        /// These are the part filters; each is matched against the cached part of the same name.
        /// </summary>
        private readonly CompiledHeaderFooterWhere? _header;
        private readonly CompiledHeaderFooterWhere? _footer;
        private readonly CompiledHeaderFooterWhere? _dateAndTime;
        private readonly CompiledHeaderFooterWhere? _slideNumber;
        private readonly CompiledHeadersFootersWhere[]? _or;
        private readonly CompiledHeadersFootersWhere[]? _and;
        private readonly CompiledHeadersFootersWhere? _not;

        private CompiledHeadersFootersWhere(
            BoolPredicate? displayOnTitleSlide,
            CompiledHeaderFooterWhere? header,
            CompiledHeaderFooterWhere? footer,
            CompiledHeaderFooterWhere? dateAndTime,
            CompiledHeaderFooterWhere? slideNumber,
            CompiledHeadersFootersWhere[]? or,
            CompiledHeadersFootersWhere[]? and,
            CompiledHeadersFootersWhere? not)
        {
            _displayOnTitleSlide = displayOnTitleSlide;
            _header = header;
            _footer = footer;
            _dateAndTime = dateAndTime;
            _slideNumber = slideNumber;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>Compile a HeadersFootersWhere object.</summary>
        public static CompiledHeadersFootersWhere? From(HeadersFootersWhere? where)
        {
            if (where == null) return null;
            
            // CompiledHeaderFooterWhere.From returns null for an absent part, so only the parts
            // named in the source become checks.
            return new CompiledHeadersFootersWhere(
                where.DisplayOnTitleSlide,
                CompiledHeaderFooterWhere.From(where.Header),
                CompiledHeaderFooterWhere.From(where.Footer),
                CompiledHeaderFooterWhere.From(where.DateAndTime),
                CompiledHeaderFooterWhere.From(where.SlideNumber),
                where.Or != null ? Array.ConvertAll(where.Or, w => From(w)) : null,
                where.And != null ? Array.ConvertAll(where.And, w => From(w)) : null,
                From(where.Not));
        }

        /// <summary>
        /// Check if a headers/footers index matches.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            // An $or group with no non-null entry that accepts the index, including an empty
            // group, makes the result false; null $and entries are skipped.
            if (_or != null)
            {
                bool matched = false;
                foreach (var where in _or)
                {
                    if (where != null && where.MatchesIndex(index))
                    {
                        matched = true;
                        break;
                    }
                }
                if (!matched) return false;
            }

            if (_and != null)
            {
                foreach (var where in _and)
                {
                    if (where != null && !where.MatchesIndex(index)) return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Check if headers/footers properties match.
        /// </summary>
        public bool Matches(ICachedHeadersFooters cache)
        {
            // The filter's own conditions run before the logical branches, and the first failing
            // one returns false.
            if (_displayOnTitleSlide != null && !_displayOnTitleSlide.Matches(cache.DisplayOnTitleSlide)) return false;
            if (_header != null)
            {
                // A part condition requires the part to exist: if the cached Header is null the
                // whole set fails, even when the header filter has no conditions of its own.
                if (cache.Header == null) return false;
                if (!_header.Matches(cache.Header)) return false;
            }
            if (_footer != null)
            {
                // The same rule applies to the footer: a missing cached part fails the set.
                if (cache.Footer == null) return false;
                if (!_footer.Matches(cache.Footer)) return false;
            }
            if (_dateAndTime != null)
            {
                // A missing cached date-and-time part fails the set whenever a date-and-time
                // filter is given.
                if (cache.DateAndTime == null) return false;
                if (!_dateAndTime.Matches(cache.DateAndTime)) return false;
            }
            if (_slideNumber != null)
            {
                // A missing cached slide-number part fails the set whenever a slide-number filter
                // is given.
                if (cache.SlideNumber == null) return false;
                if (!_slideNumber.Matches(cache.SlideNumber)) return false;
            }

            // At least one non-null branch must match the whole set. For example, branches
            // {header: …} and {footer: …} accept a set whose header or footer satisfies its
            // filter.
            if (_or != null)
            {
                bool matched = false;
                foreach (var where in _or)
                {
                    if (where != null && where.Matches(cache))
                    {
                        matched = true;
                        break;
                    }
                }
                if (!matched) return false;
            }

            if (_and != null)
            {
                foreach (var where in _and)
                {
                    if (where != null && !where.Matches(cache)) return false;
                }
            }

            // $not rejects the set when its whole subtree, branches included, matches.
            if (_not != null && _not.Matches(cache)) return false;

            return true;
        }
    }
}
