/*
 * Compiles a TableColumnWhere query into an immutable matcher for cached table columns. From
 * compiles the parent table and cell sub-queries and the logic branches recursively and keeps the
 * index, width and count predicates as given. Matches scans the column's cells by position, using
 * the cell matcher's index test to skip positions before fetching them, and returns false at the
 * first condition that fails.
 */
using System;
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	public sealed class CompiledTableColumnWhere
	{
		private readonly CompiledTableWhere _parentTable;
		/// <summary>
		/// Tested by both MatchesIndex and Matches, so an index restriction applies whether the
		/// caller has only a position or the cached column.
		/// </summary>
		private readonly IntPredicate _index;
		private readonly FloatPredicate _width;
		private readonly CompiledTableCellWhere _cells;
		private readonly IntPredicate _cellsCount;
		private readonly CompiledTableColumnWhere[] _or;
		private readonly CompiledTableColumnWhere[] _and;
		private readonly CompiledTableColumnWhere _not;

		#region Constructor

		private CompiledTableColumnWhere(CompiledTableWhere parentTable,
			IntPredicate index,
			FloatPredicate width,
			CompiledTableCellWhere cells,
			IntPredicate cellsCount,
			CompiledTableColumnWhere[] or,
			CompiledTableColumnWhere[] and,
			CompiledTableColumnWhere not)
		{
			this._parentTable = parentTable;
			this._index = index;
			this._width = width;
			this._cells = cells;
			this._cellsCount = cellsCount;
			this._or = or;
			this._and = and;
			this._not = not;
		}
		#endregion
		public static CompiledTableColumnWhere From(TableColumnWhere where)
		{
			if (where is null) return null;
			return new CompiledTableColumnWhere(CompiledTableWhere.From(where.ParentTable),
				where.Index,
				where.Width,
				CompiledTableCellWhere.From(where.Cells),
				where.CellsCount,
				where.Or != null ? Array.ConvertAll(where.Or, w => From(w)) : null,
				where.And != null ? Array.ConvertAll(where.And, w => From(w)) : null,
				From(where.Not));
		}

		public bool MatchesIndex(int index)
		{
			if (this._index != null)
			{
				if (!this._index.Matches(index)) return false;
			}

			if (this._or != null)
			{
				var matchedOr = false;
				foreach (var condition in this._or)
				{
					if (condition is null) continue;
					if (condition.MatchesIndex(index))
					{
						matchedOr = true;
						break;
					}
				}

				if (!matchedOr)
				{
					return false;
				}
			}

			if (this._and != null)
			{
				foreach (var condition in this._and)
				{
					if (condition is null) continue;
					if (!condition.MatchesIndex(index))
					{
						return false;
					}
				}
			}
			return true;
		}


		/// <summary>
		/// Unlike MatchesIndex, this ignores the column's own index predicate and checks only the
		/// parent table condition and the $or and $and branches.
		/// </summary>
		public bool MatchesParentTableIndex(int index)
		{
			if (this._parentTable != null)
			{
				if (!this._parentTable.MatchesIndex(index)) return false;
			}

			if (this._or != null)
			{
				var matchedOr = false;
				foreach (var condition in this._or)
				{
					if (condition is null) continue;
					if (condition.MatchesParentTableIndex(index))
					{
						matchedOr = true;
						break;
					}
				}

				if (!matchedOr)
				{
					return false;
				}
			}

			if (this._and != null)
			{
				foreach (var condition in this._and)
				{
					if (condition is null) continue;
					if (!condition.MatchesParentTableIndex(index))
					{
						return false;
					}
				}
			}
			return true;
		}


		public bool Matches(ICachedTableColumn cache)
		{
			if (this._parentTable != null)
			{
				var _value = cache.ParentTable;
				if (_value is null) return false;
				if (!this._parentTable.Matches(_value)) return false;
			}

			if (this._index != null)
			{
				if (!this._index.Matches(cache.Index)) return false;
			}

			if (this._width != null)
			{
				if (!this._width.Matches(cache.Width)) return false;
			}

			if (this._cells != null)
			{
				// A failed count lookup or a null count rejects the column outright instead of
				// treating it as having no cells.
				if (!cache.TryGetCellsCount(out var _count) || !_count.HasValue) return false;
				var matchedCells = false;
				for (int _i = 0; _i < _count.GetValueOrDefault(); _i++)
				{
					// The position filter runs first, so TryGetCells is only called for positions
					// the cell query can accept; with a count of 3 and a rowIndex predicate that
					// accepts only 2, positions 0 and 1 are skipped without fetching a cell.
					if (this._cells.MatchesParentRowIndex(_i)
						&& cache.TryGetCells(_i, out var _value) && _value != null
						&& this._cells.Matches(_value))
					{
						matchedCells = true;
						break;
					}
				}

				if (!matchedCells)
				{
					return false;
				}
			}

			// The count predicate is checked apart from the cell scan and reads cache.CellsCount
			// rather than the value from TryGetCellsCount.
			if (this._cellsCount != null)
			{
				if (!this._cellsCount.Matches(cache.CellsCount)) return false;
			}

			if (this._or != null)
			{
				var matchedOr = false;
				foreach (var condition in this._or)
				{
					if (condition is null) continue;
					if (condition.Matches(cache))
					{
						matchedOr = true;
						break;
					}
				}

				if (!matchedOr)
				{
					return false;
				}
			}

			if (this._and != null)
			{
				foreach (var condition in this._and)
				{
					if (condition is null) continue;
					if (!condition.Matches(cache))
					{
						return false;
					}
				}
			}

			// Runs after every other check; a matching $not subtree rejects the column.
			if (this._not != null)
			{
				if (this._not.Matches(cache)) return false;
			}

			return true;
		}
	}
}
