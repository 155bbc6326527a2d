/*
 * Evaluates a header/footer filter against cached header or footer values. From converts a
 * HeaderFooterWhere once: it wraps the text and format string predicates in
 * CompiledStringPredicate, keeps the visibility and use-format bool predicates, and compiles the
 * $or, $and and $not branches recursively. Matches checks the filter's own predicates, then
 * requires one matching $or branch, every non-null $and branch and a non-matching $not.
 * MatchesIndex applies only the $or/$and combination to an index. CompiledHeadersFootersWhere
 * builds one of these for each of its header, footer, date-and-time and slide-number conditions.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    /// <summary>
    /// Compiled (optimized) version of HeaderFooterWhere.
    /// </summary>
    public sealed class CompiledHeaderFooterWhere
    {
        /// <summary>
        /// Null means the condition is not set; the string predicates are built once in From and
        /// reused by every Matches call.
        /// </summary>
        private readonly CompiledStringPredicate? _text;
        private readonly BoolPredicate? _visible;
        private readonly BoolPredicate? _useFormat;
        private readonly CompiledStringPredicate? _format;
        private readonly CompiledHeaderFooterWhere[]? _or;
        private readonly CompiledHeaderFooterWhere[]? _and;
        private readonly CompiledHeaderFooterWhere? _not;

        private CompiledHeaderFooterWhere(
            CompiledStringPredicate? text,
            BoolPredicate? visible,
            BoolPredicate? useFormat,
            CompiledStringPredicate? format,
            CompiledHeaderFooterWhere[]? or,
            CompiledHeaderFooterWhere[]? and,
            CompiledHeaderFooterWhere? not)
        {
            _text = text;
            _visible = visible;
            _useFormat = useFormat;
            _format = format;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>Compile a HeaderFooterWhere object.</summary>
        public static CompiledHeaderFooterWhere? From(HeaderFooterWhere? where)
        {
            // A null source yields null, so absent nested filters and an absent $not become null
            // fields.
            if (where == null) return null;
            
            // Null entries inside the source $or and $and arrays compile to null entries, which
            // the matching loops skip.
            return new CompiledHeaderFooterWhere(
                where.Text != null ? new CompiledStringPredicate(where.Text) : null,
                where.Visible,
                where.UseFormat,
                where.Format != null ? new CompiledStringPredicate(where.Format) : null,
                where.Or != null ? Array.ConvertAll(where.Or, w => From(w)) : null,
                where.And != null ? Array.ConvertAll(where.And, w => From(w)) : null,
                From(where.Not));
        }

        /// <summary>
        /// Check if a header/footer index matches.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            // Returns true unless the $or group exists and no non-null branch accepts the index,
            // or a non-null $and branch rejects it; an empty $or array therefore rejects every
            // index.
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
        /// Check if header/footer properties match.
        /// </summary>
        public bool Matches(ICachedHeaderFooter cache)
        {
            // Each property predicate that is set must accept the cached value, and the first
            // failure returns false without evaluating later predicates or any branch.
            if (_text != null && !_text.Matches(cache.Text)) return false;
            if (_visible != null && !_visible.Matches(cache.Visible)) return false;
            if (_useFormat != null && !_useFormat.Matches(cache.UseFormat)) return false;
            // Format is compared through its string form; when the cached Format is null, null is
            // passed to the string predicate, so the result depends on how that predicate treats
            // null.
            if (_format != null && !_format.Matches(cache.Format?.ToString())) return false;

            // At least one non-null $or branch must match the same header/footer; an empty array,
            // or one holding only nulls, fails.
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

            // $not rejects the item when its whole subtree matches.
            if (_not != null && _not.Matches(cache)) return false;

            return true;
        }
    }
}
