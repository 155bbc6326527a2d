#pragma warning disable CS1591 // Missing xmldoc comment
#pragma warning disable CS0649 // Field never used, never assigned, or has no default (can happen with optional properties)
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Runtime.CompilerServices;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
    #region TableRowWhere Definition

    /// <summary>
    /// A set of conditions to identify tableRow instances.
    /// </summary>
    public sealed class CompiledTableRowWhere
    {
        /// <summary>
        /// Null fields mean no condition on that property; every check below is skipped when its
        /// field is null.
        /// </summary>
        private readonly CompiledTableWhere _parentTable;
        private readonly IntPredicate _index;
        private readonly FloatPredicate _height;
        private readonly CompiledTableCellWhere _cells;
        private readonly IntPredicate _cellsCount;

        // A variant of TableRowWhere which has had its references replaced with compiled
        // objects so all checks can be done without variable lookup.
        private readonly CompiledTableRowWhere[] _or;

        private readonly CompiledTableRowWhere[] _and;

        /// <summary>
        /// Only Matches honours the not branch; MatchesIndex and MatchesParentTableIndex ignore it,
        /// because a pre-filter must not reject an index that the full test might still accept.
        /// </summary>
        private readonly CompiledTableRowWhere _not;

        private CompiledTableRowWhere(
            CompiledTableWhere parentTable,
            IntPredicate index,
            FloatPredicate height,
            CompiledTableCellWhere cells,
            IntPredicate cellsCount,
            CompiledTableRowWhere[] or, CompiledTableRowWhere[] and, CompiledTableRowWhere not)
        {
            _parentTable = parentTable;
            _index = index;
            _height = height;
            _cells = cells;
            _cellsCount = cellsCount;
            _or = or;
            _and = and;
            _not = not;
        }

        /// <summary>
        /// Compiles a <see cref="TableRowWhere"/> into a tree of <see cref="CompiledTableRowWhere"/> objects.
        /// </summary>
        /// <param name="where">The <see cref="TableRowWhere"/> instance to compile.</param>
        /// <returns>The newly-compiled query.</returns>
        public static CompiledTableRowWhere From(TableRowWhere where)
        {
            // A null query compiles to null, so a missing child condition stays unset instead of
            // becoming an always-true node.
            if (where == null) { return null; }
            return new CompiledTableRowWhere(
                CompiledTableWhere.From(where.ParentTable),
                where.Index,
                where.Height,
                CompiledTableCellWhere.From(where.Cells),
                where.CellsCount,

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
            // This pre-filter checks only the index parts of the tree, so callers can skip
            // fetching a row whose position can never match.
            if (_index != null && !_index.Matches(index)) { return false; }
            if (_or != null)
            {
                var anyMatch = false;
                foreach (var or in _or)
                {
                    // An empty or array leaves anyMatch false, so "$or": [] rejects every index,
                    // while an empty and array accepts every index.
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
        public bool MatchesParentTableIndex(int index)
        {
            // Only the parent table's index conditions are tested here; its other conditions wait
            // for Matches.
            if (_parentTable != null && !_parentTable.MatchesIndex(index)) { return false; }
            if (_or != null)
            {
                var anyMatch = false;
                foreach (var or in _or)
                {
                    if (or != null && or.MatchesParentTableIndex(index)) { anyMatch = true; break; }
                }
                if (!anyMatch) { return false; }
            }
            if (_and != null)
            {
                foreach (var and in _and)
                {
                    if (and != null && !and.MatchesParentTableIndex(index)) { return false; }
                }
            }
            return true;
        }

        /// <summary>
        /// Determines if a cached instance matches the specified conditions.
        /// </summary>
        /// <param name="cache">The cached tableRow object to test.</param>
        /// <returns>True if the cached TableRow matches all specified conditions; otherwise, false.</returns>
        public bool Matches(ICachedTableRow cache)
        {
            if (_parentTable != null)
            {
                var parentTable = cache.ParentTable;
                // A row without a cached parent table fails any parent condition instead of
                // passing it.
                if (parentTable == null) { return false; }
                if (!_parentTable.Matches(parentTable)) { return false; }
            }
            if (_index != null && !_index.Matches(cache.Index)) { return false; }
            if (_height != null && !_height.Matches(cache.Height)) { return false; }
            if (_cells != null)
            {
                int count;
                // If the cell count cannot be read or is not an int, the cells condition fails.
                // For example, a count of 3 tests cells 0, 1 and 2 and stops at the first match.
                if (cache.TryGetCellsCount(out var countOrNull) && countOrNull is int) { count = (int)countOrNull; } else { return false; }
                var any = false;
                for (var i = 0; i < count; i++)
                {
                    // Cells are matched by column position, so the index pre-filter runs before
                    // the cell is fetched, and a cell that cannot be fetched or is null counts as
                    // no match.
                    if (_cells.MatchesParentColumnIndex(i) && cache.TryGetCells(i, out var value) && value != null && _cells.Matches(value)) { any = true; break; }
                }
                if (!any) { return false; }
            }
            if (_cellsCount != null && !_cellsCount.Matches(cache.CellsCount)) { return false; }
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
            // The not branch is tested last, against the whole cached row, and a match here
            // rejects the row.
            if (_not != null && _not.Matches(cache)) { return false; }
            return true;
        }
    }

    #endregion TableRowWhere Definition
}
#pragma warning restore CS0649 // Field never used, never assigned, or has no default (can happen with optional properties)
#pragma warning restore CS1591 // Missing xmldoc comment
