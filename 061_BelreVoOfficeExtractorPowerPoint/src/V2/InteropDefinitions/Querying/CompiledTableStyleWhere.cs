#pragma warning disable CS1591 // Missing xmldoc comment
#pragma warning disable CS0649 // Field never used, never assigned, or has no default (can happen with optional properties)
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Runtime.CompilerServices;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    #region TableStyleWhere Definition

    /// <summary>
    /// A set of conditions to identify tableStyle instances.
    /// </summary>
    public sealed class CompiledTableStyleWhere
    {
        /// <summary>
        /// String predicates are wrapped into compiled form once, when the query is built, instead
        /// of on every match.
        /// </summary>
        private readonly CompiledStringPredicate _id;
        private readonly CompiledStringPredicate _name;

        // A variant of TableStyleWhere which has had its references replaced with compiled
        // objects so all checks can be done without variable lookup.
        private readonly CompiledTableStyleWhere[] _or;

        private readonly CompiledTableStyleWhere[] _and;

        private readonly CompiledTableStyleWhere _not;

        private CompiledTableStyleWhere(
            CompiledStringPredicate id,
            CompiledStringPredicate name,
            CompiledTableStyleWhere[] or, CompiledTableStyleWhere[] and, CompiledTableStyleWhere not)
        {
            _id = id;
            _name = name;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// Compiles a <see cref="TableStyleWhere"/> into a tree of <see cref="CompiledTableStyleWhere"/> objects.
        /// </summary>
        /// <param name="where">The <see cref="TableStyleWhere"/> instance to compile.</param>
        /// <returns>The newly-compiled query.</returns>
        public static CompiledTableStyleWhere From(TableStyleWhere where)
        {
            if (where == null) { return null; }
            return new CompiledTableStyleWhere(
                !(where.Id is null) ? new CompiledStringPredicate(where.Id) : null,
                !(where.Name is null) ? new CompiledStringPredicate(where.Name) : null,

                where.Or is null ? null : Array.ConvertAll(where.Or, w => From(w)),

                where.And is null ? null : Array.ConvertAll(where.And, w => From(w)),
                From(where.Not));
        }

        /// <summary>
        /// Determines if the given index matches the specified conditions.
        /// </summary>
        /// <param name="index">An ordinal into a collection.</param>
        /// <returns>True if the index matches all specified conditions; otherwise, false.</returns>
        public bool MatchesIndex(int index)
        {
            // A style has no index conditions of its own, so only the or and and branches can
            // reject an index, and the not branch is left for Matches.
            if (_or != null)
            {
                var anyMatch = false;
                foreach (var or in _or)
                {
                    if (or != null && or.MatchesIndex(index)) { anyMatch = true; break; }
                }
                // An empty or array rejects everything, because anyMatch stays false.
                if (!anyMatch) { return false; }
            }
            if (_and != null)
            {
                foreach (var and in _and)
                {
                    if (and != null && !and.MatchesIndex(index)) { return false; }
                }
            }
            return true;
        }

        /// <summary>
        /// Determines if a cached instance matches the specified conditions.
        /// </summary>
        /// <param name="cache">The cached tableStyle object to test.</param>
        /// <returns>True if the cached TableStyle matches all specified conditions; otherwise, false.</returns>
        public bool Matches(ICachedTableStyle cache)
        {
            // Id is checked before Name, and the first failing check returns false without testing
            // the rest.
            if (_id != null && !_id.Matches(cache.Id)) { return false; }
            if (_name != null && !_name.Matches(cache.Name)) { return false; }
            if (_or != null)
            {
                var anyMatch = false;
                foreach (var or in _or)
                {
                    if (or != null && or.Matches(cache)) { anyMatch = true; break; }
                }
                if (!anyMatch) { return false; }
            }
            if (_and != null)
            {
                foreach (var and in _and)
                {
                    if (and != null && !and.Matches(cache)) { return false; }
                }
            }
            // Not is checked after all positive conditions, so a style is rejected only when it
            // passes everything else and also matches the negated query.
            if (_not != null && _not.Matches(cache)) { return false; }
            return true;
        }
    }

    #endregion TableStyleWhere Definition
}
#pragma warning restore CS0649 // Field never used, never assigned, or has no default (can happen with optional properties)
#pragma warning restore CS1591 // Missing xmldoc comment
