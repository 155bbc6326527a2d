/*
 * Evaluates a compiled set of table conditions against a cached table. From converts a
 * deserialized TableWhere into this immutable tree once: it wraps the title in a
 * CompiledStringPredicate and compiles each nested condition through that type's own From. Matches
 * tests the table's own predicates, then its shape, background and style, then whether any row and
 * any column qualify, and finally applies $or, $and and $not. MatchesIndex and
 * MatchesParentShapeIndex test position only, so candidates can be ruled out before they are
 * fetched.
 */
#pragma warning disable CS1591 // Missing xmldoc comment
#pragma warning disable CS0649 // Field never used, never assigned, or has no default (can happen with optional properties)
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Runtime.CompilerServices;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    #region TableWhere Definition

    /// <summary>
    /// A set of conditions to identify table instances.
    /// </summary>
    public sealed class CompiledTableWhere
    {
        /// <summary>
        /// Null sets no condition on the owning shape; when set, a table with no parent shape fails
        /// Matches.
        /// </summary>
        private readonly CompiledShapeWhere _parentShape;
        /// <summary>
        /// The six layout flags keep the same BoolPredicate instances the source query holds; only
        /// the title and the nested conditions are converted.
        /// </summary>
        private readonly BoolPredicate _firstCol;
        private readonly BoolPredicate _firstRow;
        private readonly BoolPredicate _horizBanding;
        private readonly BoolPredicate _lastCol;
        private readonly BoolPredicate _lastRow;
        private readonly BoolPredicate _vertBanding;
        private readonly CompiledStringPredicate _title;
        private readonly CompiledTableBackgroundWhere _background;
        private readonly CompiledTableStyleWhere _style;
        /// <summary>
        /// Rows and columns are existential: the table passes when at least one row, or one column,
        /// satisfies the nested condition.
        /// </summary>
        private readonly CompiledTableRowWhere _rows;
        private readonly CompiledTableColumnWhere _columns;

        // A variant of TableWhere which has had its references replaced with compiled
        // objects so all checks can be done without variable lookup.
        private readonly CompiledTableWhere[] _or;

        /// <summary>
        /// Every non-null entry must match; null entries come from null elements in the source
        /// array and are skipped, so an empty array imposes nothing.
        /// </summary>
        private readonly CompiledTableWhere[] _and;

        /// <summary>
        /// Negation applies only in Matches; both index methods ignore it, since they only rule
        /// candidates out and negating a partial check could wrongly exclude a match.
        /// </summary>
        private readonly CompiledTableWhere _not;

        private CompiledTableWhere(
            CompiledShapeWhere parentShape,
            BoolPredicate firstCol,
            BoolPredicate firstRow,
            BoolPredicate horizBanding,
            BoolPredicate lastCol,
            BoolPredicate lastRow,
            BoolPredicate vertBanding,
            CompiledStringPredicate title,
            CompiledTableBackgroundWhere background,
            CompiledTableStyleWhere style,
            CompiledTableRowWhere rows,
            CompiledTableColumnWhere columns,
            CompiledTableWhere[] or, CompiledTableWhere[] and, CompiledTableWhere not)
        {
            _parentShape = parentShape;
            _firstCol = firstCol;
            _firstRow = firstRow;
            _horizBanding = horizBanding;
            _lastCol = lastCol;
            _lastRow = lastRow;
            _vertBanding = vertBanding;
            _title = title;
            _background = background;
            _style = style;
            _rows = rows;
            _columns = columns;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// Compiles a <see cref="TableWhere"/> into a tree of <see cref="CompiledTableWhere"/> objects.
        /// </summary>
        /// <param name="where">The <see cref="TableWhere"/> instance to compile.</param>
        /// <returns>The newly-compiled query.</returns>
        public static CompiledTableWhere From(TableWhere where)
        {
            // A null source yields null, meaning no condition; the recursive calls for Or, And and
            // Not rely on this, so null array elements compile to null entries.
            if (where == null) { return null; }
            return new CompiledTableWhere(
                CompiledShapeWhere.From(where.ParentShape),
                where.FirstCol,
                where.FirstRow,
                where.HorizBanding,
                where.LastCol,
                where.LastRow,
                where.VertBanding,
                !(where.Title is null) ? new CompiledStringPredicate(where.Title) : null,
                CompiledTableBackgroundWhere.From(where.Background),
                CompiledTableStyleWhere.From(where.Style),
                CompiledTableRowWhere.From(where.Rows),
                CompiledTableColumnWhere.From(where.Columns),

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
            // There is no index predicate of its own here; only the combinators restrict position.
            // An $or array that is empty or holds only nulls leaves anyMatch false and rejects
            // every index.
            if (_or != null)
            {
                var anyMatch = false;
                foreach (var or in _or)
                {
                    if (or != null && or.MatchesIndex(index)) { anyMatch = true; break; }
                }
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
        /// Determines if the given parent ordinal matches the specified conditions.
        /// </summary>
        /// <param name="index">An ordinal into a parent collection.</param>
        /// <returns>True if the index matches all specified conditions; otherwise, false.</returns>
        public bool MatchesParentShapeIndex(int index)
        {
            // Tests the owning shape's ordinal with the parent-shape condition's MatchesIndex,
            // then recurses through $or and $and with that same ordinal, so shape positions ruled
            // out by the combinators are rejected without loading the shape.
            if (_parentShape != null && !_parentShape.MatchesIndex(index)) { return false; }
            if (_or != null)
            {
                var anyMatch = false;
                foreach (var or in _or)
                {
                    if (or != null && or.MatchesParentShapeIndex(index)) { anyMatch = true; break; }
                }
                if (!anyMatch) { return false; }
            }
            if (_and != null)
            {
                foreach (var and in _and)
                {
                    if (and != null && !and.MatchesParentShapeIndex(index)) { return false; }
                }
            }
            return true;
        }

        /// <summary>
        /// Determines if a cached instance matches the specified conditions.
        /// </summary>
        /// <param name="cache">The cached table object to test.</param>
        /// <returns>True if the cached Table matches all specified conditions; otherwise, false.</returns>
        public bool Matches(ICachedTable cache)
        {
            // Checks run in this order: parent shape, flags and title, background and style, rows,
            // columns, then combinators. Each failure returns at once, so later lookups such as
            // row enumeration are skipped.
            if (_parentShape != null)
            {
                var parentShape = cache.ParentShape;
                if (parentShape == null) { return false; }
                if (!_parentShape.Matches(parentShape)) { return false; }
            }
            if (_firstCol != null && !_firstCol.Matches(cache.FirstCol)) { return false; }
            if (_firstRow != null && !_firstRow.Matches(cache.FirstRow)) { return false; }
            if (_horizBanding != null && !_horizBanding.Matches(cache.HorizBanding)) { return false; }
            if (_lastCol != null && !_lastCol.Matches(cache.LastCol)) { return false; }
            if (_lastRow != null && !_lastRow.Matches(cache.LastRow)) { return false; }
            if (_vertBanding != null && !_vertBanding.Matches(cache.VertBanding)) { return false; }
            if (_title != null && !_title.Matches(cache.Title)) { return false; }
            // If a background or style condition is set and the table lacks that object, it counts
            // as a mismatch; null is never passed to the nested condition.
            if (_background != null)
            {
                var background = cache.Background;
                if (background == null) { return false; }
                if (!_background.Matches(background)) { return false; }
            }
            if (_style != null)
            {
                var style = cache.Style;
                if (style == null) { return false; }
                if (!_style.Matches(style)) { return false; }
            }
            if (_rows != null)
            {
                int count;
                // The row count must be readable and be an int; otherwise the row condition fails
                // rather than being assumed satisfied. A count of 0 skips the loop and also fails.
                if (cache.TryGetRowsCount(out var countOrNull) && countOrNull is int) { count = (int)countOrNull; } else { return false; }
                var any = false;
                for (var i = 0; i < count; i++)
                {
                    // The position test runs before TryGetRows, so rows at unwanted positions are
                    // never fetched. Example: with 3 rows and a row index predicate that accepts
                    // only 2, rows 0 and 1 are skipped by CompiledTableRowWhere.MatchesIndex,
                    // while row 2 is fetched and, if non-null, tested with Matches. The loop stops
                    // at the first hit.
                    if (_rows.MatchesIndex(i) && cache.TryGetRows(i, out var value) && value != null && _rows.Matches(value)) { any = true; break; }
                }
                if (!any) { return false; }
            }
            if (_columns != null)
            {
                int count;
                // Columns follow the row rule: an unreadable or zero count fails, and one matching
                // column is enough.
                if (cache.TryGetColumnsCount(out var countOrNull) && countOrNull is int) { count = (int)countOrNull; } else { return false; }
                var any = false;
                for (var i = 0; i < count; i++)
                {
                    if (_columns.MatchesIndex(i) && cache.TryGetColumns(i, out var value) && value != null && _columns.Matches(value)) { any = true; break; }
                }
                if (!any) { return false; }
            }
            // At least one non-null $or branch must match. Each branch is a full
            // CompiledTableWhere, so it reruns all of its own checks against the same table.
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
            // A table matched by $not is rejected; a null $not leaves the result as decided above.
            if (_not != null && _not.Matches(cache)) { return false; }
            return true;
        }
    }

    #endregion TableWhere Definition
}
#pragma warning restore CS0649 // Field never used, never assigned, or has no default (can happen with optional properties)
#pragma warning restore CS1591 // Missing xmldoc comment
