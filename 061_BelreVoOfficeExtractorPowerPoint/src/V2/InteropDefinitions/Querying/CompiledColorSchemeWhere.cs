/*
 * Compiles a deserialized ColorSchemeWhere filter into a readonly tree and evaluates it against a
 * cached color scheme. From walks the query once. It wraps each color-slot predicate that is set
 * in a CompiledStringPredicate and compiles the $or, $and and $not branches recursively. Matches
 * then tests a cache against that tree, while MatchesIndex tests a position using only the logical
 * lists. A slot left null in the query puts no constraint on the matching slot of the cache.
 */
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
/// <summary>
/// Instances come only from From, since the constructor is private, and every field is readonly, so
/// a compiled tree does not change after it is built.
/// </summary>
public sealed class CompiledColorSchemeWhere
    {
        /// <summary>
        /// Each slot field is null when the query left that slot out, and Matches skips a null
        /// field instead of failing on it.
        /// </summary>
        private readonly CompiledStringPredicate? _dark1;
        private readonly CompiledStringPredicate? _light1;
        private readonly CompiledStringPredicate? _dark2;
        private readonly CompiledStringPredicate? _light2;
        private readonly CompiledStringPredicate? _accent1;
        private readonly CompiledStringPredicate? _accent2;
        private readonly CompiledStringPredicate? _accent3;
        private readonly CompiledStringPredicate? _accent4;
        private readonly CompiledStringPredicate? _accent5;
        private readonly CompiledStringPredicate? _accent6;
        private readonly CompiledStringPredicate? _hyperlink;
        private readonly CompiledStringPredicate? _followedHyperlink;
        /// <summary>
        /// _or and _and may hold null entries, because From maps a null source element to null;
        /// both match loops pass over such entries through the null-conditional call.
        /// </summary>
        private readonly CompiledColorSchemeWhere[]? _or;
        private readonly CompiledColorSchemeWhere[]? _and;
        /// <summary>
        /// A single negated branch; Matches fails the whole node when this branch matches.
        /// </summary>
        private readonly CompiledColorSchemeWhere? _not;

        private CompiledColorSchemeWhere(
            CompiledStringPredicate? dark1,
            CompiledStringPredicate? light1,
            CompiledStringPredicate? dark2,
            CompiledStringPredicate? light2,
            CompiledStringPredicate? accent1,
            CompiledStringPredicate? accent2,
            CompiledStringPredicate? accent3,
            CompiledStringPredicate? accent4,
            CompiledStringPredicate? accent5,
            CompiledStringPredicate? accent6,
            CompiledStringPredicate? hyperlink,
            CompiledStringPredicate? followedHyperlink,
            CompiledColorSchemeWhere[]? or,
            CompiledColorSchemeWhere[]? and,
            CompiledColorSchemeWhere? not)
        {
            _dark1 = dark1;
            _light1 = light1;
            _dark2 = dark2;
            _light2 = light2;
            _accent1 = accent1;
            _accent2 = accent2;
            _accent3 = accent3;
            _accent4 = accent4;
            _accent5 = accent5;
            _accent6 = accent6;
            _hyperlink = hyperlink;
            _followedHyperlink = followedHyperlink;
            _or = or;
            _and = and;
            _not = not;
        }

        public static CompiledColorSchemeWhere? From(ColorSchemeWhere? where)
        {
            // A null query compiles to null, which keeps absent nested branches such as Not null
            // in the compiled tree.
            if (where is null) return null;
            // Arguments must follow the private constructor's order: twelve slot predicates, then
            // or, and, not. The ! on From(w) only silences the nullable warning, so a null element
            // still becomes a null entry.
            return new CompiledColorSchemeWhere(
                where.Dark1 is null ? null : new CompiledStringPredicate(where.Dark1),
                where.Light1 is null ? null : new CompiledStringPredicate(where.Light1),
                where.Dark2 is null ? null : new CompiledStringPredicate(where.Dark2),
                where.Light2 is null ? null : new CompiledStringPredicate(where.Light2),
                where.Accent1 is null ? null : new CompiledStringPredicate(where.Accent1),
                where.Accent2 is null ? null : new CompiledStringPredicate(where.Accent2),
                where.Accent3 is null ? null : new CompiledStringPredicate(where.Accent3),
                where.Accent4 is null ? null : new CompiledStringPredicate(where.Accent4),
                where.Accent5 is null ? null : new CompiledStringPredicate(where.Accent5),
                where.Accent6 is null ? null : new CompiledStringPredicate(where.Accent6),
                where.Hyperlink is null ? null : new CompiledStringPredicate(where.Hyperlink),
                where.FollowedHyperlink is null ? null : new CompiledStringPredicate(where.FollowedHyperlink),
                where.Or is null ? null : Array.ConvertAll(where.Or, w => From(w)!),
                where.And is null ? null : Array.ConvertAll(where.And, w => From(w)!),
                From(where.Not));
        }

        /// <summary>
        /// Evaluates only the $or and $and lists against an index, recursing into children the same
        /// way. Slot predicates and $not are not consulted, so a node with neither list returns
        /// true for every index.
        /// </summary>
        public bool MatchesIndex(int index)
        {
            if (_or is not null)
            {
                bool any = false;
                foreach (var child in _or)
                {
                    // A child counts only when it yields exactly true; a null child yields null
                    // and is passed over.
                    if (child?.MatchesIndex(index) == true) { any = true; break; }
                }
                // An empty $or array leaves any false and so rejects, while a missing $or imposes
                // nothing.
                if (!any) return false;
            }
            if (_and is not null)
            {
                foreach (var child in _and)
                {
                    // Only an explicit false rejects, so null entries and an empty $and array let
                    // this check pass.
                    if (child?.MatchesIndex(index) == false) return false;
                }
            }
            return true;
        }

        /// <summary>
        /// Applies every present constraint as a logical AND and stops at the first failure. The
        /// order is: slot predicates in declaration order, then at least one $or child, then every
        /// $and child, then the negation of $not. For example, a tree with Accent1 set and $or
        /// [null, X] matches when Accent1 passes and X matches the cache.
        /// </summary>
        public bool Matches(ICachedColorScheme cache)
        {
            // Each raw slot value from the cache goes straight to its compiled predicate; how a
            // null cache value is judged is up to CompiledStringPredicate.
            if (_dark1 is not null && !_dark1.Matches(cache.Dark1)) return false;
            if (_light1 is not null && !_light1.Matches(cache.Light1)) return false;
            if (_dark2 is not null && !_dark2.Matches(cache.Dark2)) return false;
            if (_light2 is not null && !_light2.Matches(cache.Light2)) return false;
            if (_accent1 is not null && !_accent1.Matches(cache.Accent1)) return false;
            if (_accent2 is not null && !_accent2.Matches(cache.Accent2)) return false;
            if (_accent3 is not null && !_accent3.Matches(cache.Accent3)) return false;
            if (_accent4 is not null && !_accent4.Matches(cache.Accent4)) return false;
            if (_accent5 is not null && !_accent5.Matches(cache.Accent5)) return false;
            if (_accent6 is not null && !_accent6.Matches(cache.Accent6)) return false;
            if (_hyperlink is not null && !_hyperlink.Matches(cache.Hyperlink)) return false;
            if (_followedHyperlink is not null && !_followedHyperlink.Matches(cache.FollowedHyperlink)) return false;
            if (_or is not null)
            {
                bool any = false;
                foreach (var child in _or)
                {
                    if (child?.Matches(cache) == true) { any = true; break; }
                }
                if (!any) return false;
            }
            if (_and is not null)
            {
                foreach (var child in _and)
                {
                    if (child?.Matches(cache) == false) return false;
                }
            }
            // $not is checked last and inverts its branch: if that branch matches, the whole node
            // fails.
            if (_not is not null && _not.Matches(cache)) return false;
            return true;
        }
    }
}
