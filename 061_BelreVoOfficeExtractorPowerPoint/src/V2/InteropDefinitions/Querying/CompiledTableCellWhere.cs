/*
 * Compiles a TableCellWhere query into an immutable matcher for cached table cells. From compiles
 * the parent row, parent column, shape, borders and logic branches recursively, while the two
 * index predicates are kept as given. Besides the full Matches check, MatchesParentRowIndex and
 * MatchesParentColumnIndex test only the index-related conditions against a bare position, which
 * lets a caller such as CompiledTableColumnWhere reject a cell position before fetching the cell.
 * In every method a null field imposes no condition.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	public sealed class CompiledTableCellWhere
	{
		private readonly CompiledTableRowWhere _parentRow;
		private readonly CompiledTableColumnWhere _parentColumn;
		/// <summary>
		/// Predicates on the cell's position; RowIndex is also tested against the index passed to
		/// MatchesParentRowIndex, and ColumnIndex against the one passed to
		/// MatchesParentColumnIndex.
		/// </summary>
		private readonly IntPredicate _rowIndex;
		private readonly IntPredicate _columnIndex;
		private readonly CompiledShapeWhere _shape;
		private readonly CompiledCellBorderWhere _borders;
		private readonly CompiledTableCellWhere[] _or;
		private readonly CompiledTableCellWhere[] _and;
		private readonly CompiledTableCellWhere _not;

		#region Constructor

		private CompiledTableCellWhere(CompiledTableRowWhere parentRow,
			CompiledTableColumnWhere parentColumn,
			IntPredicate rowIndex,
			IntPredicate columnIndex,
			CompiledShapeWhere shape,
			CompiledCellBorderWhere borders,
			CompiledTableCellWhere[] or,
			CompiledTableCellWhere[] and,
			CompiledTableCellWhere not)
		{
			this._parentRow = parentRow;
			this._parentColumn = parentColumn;
			this._rowIndex = rowIndex;
			this._columnIndex = columnIndex;
			this._shape = shape;
			this._borders = borders;
			this._or = or;
			this._and = and;
			this._not = not;
		}
		#endregion
		public static CompiledTableCellWhere From(TableCellWhere where)
		{
			if (where is null) return null;
			return new CompiledTableCellWhere(CompiledTableRowWhere.From(where.ParentRow),
				CompiledTableColumnWhere.From(where.ParentColumn),
				where.RowIndex,
				where.ColumnIndex,
				CompiledShapeWhere.From(where.Shape),
				CompiledCellBorderWhere.From(where.Borders),
				where.Or != null ? Array.ConvertAll(where.Or, w => From(w)) : null,
				where.And != null ? Array.ConvertAll(where.And, w => From(w)) : null,
				From(where.Not));
		}

		/// <summary>
		/// Consults only the $or and $and branches; with neither set every index is accepted.
		/// </summary>
		public bool MatchesIndex(int index)
		{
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
		/// A position passes only if the row-index predicate, _parentRow.MatchesIndex and the $or
		/// and $and branches all accept it; $not is left out, so negation is applied only by
		/// Matches.
		/// </summary>
		public bool MatchesParentRowIndex(int index)
		{
			if (this._rowIndex != null)
			{
				if (!this._rowIndex.Matches(index)) return false;
			}

			if (this._parentRow != null)
			{
				if (!this._parentRow.MatchesIndex(index)) return false;
			}

			if (this._or != null)
			{
				var matchedOr = false;
				foreach (var condition in this._or)
				{
					if (condition is null) continue;
					if (condition.MatchesParentRowIndex(index))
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
					if (!condition.MatchesParentRowIndex(index))
					{
						return false;
					}
				}
			}
			return true;
		}


		/// <summary>
		/// Mirrors MatchesParentRowIndex for columns: the column-index predicate, then
		/// _parentColumn.MatchesIndex, then the $or and $and branches.
		/// </summary>
		public bool MatchesParentColumnIndex(int index)
		{
			if (this._columnIndex != null)
			{
				if (!this._columnIndex.Matches(index)) return false;
			}

			if (this._parentColumn != null)
			{
				if (!this._parentColumn.MatchesIndex(index)) return false;
			}

			if (this._or != null)
			{
				var matchedOr = false;
				foreach (var condition in this._or)
				{
					if (condition is null) continue;
					if (condition.MatchesParentColumnIndex(index))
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
					if (!condition.MatchesParentColumnIndex(index))
					{
						return false;
					}
				}
			}
			return true;
		}


		public bool Matches(ICachedTableCell cache)
		{
			// Each object-valued condition fails when the cache reports that object as null.
			if (this._parentRow != null)
			{
				var _value = cache.ParentRow;
				if (_value is null) return false;
				if (!this._parentRow.Matches(_value)) return false;
			}

			if (this._parentColumn != null)
			{
				var _value = cache.ParentColumn;
				if (_value is null) return false;
				if (!this._parentColumn.Matches(_value)) return false;
			}

			if (this._rowIndex != null)
			{
				if (!this._rowIndex.Matches(cache.RowIndex)) return false;
			}

			if (this._columnIndex != null)
			{
				if (!this._columnIndex.Matches(cache.ColumnIndex)) return false;
			}

			if (this._shape != null)
			{
				var _value = cache.Shape;
				if (_value is null) return false;
				if (!this._shape.Matches(_value)) return false;
			}

			// Borders is an existential test: the cell matches when at least one non-null border
			// passes both the index check and the full condition, while a null or empty list
			// fails.
			if (this._borders != null)
			{
				var _lists = cache.Borders;
				if (_lists is null) return false;
				var matchedBorders = false;
				var _i = 0;
				foreach (var _value in _lists)
				{
					if (_value != null
						&& this._borders.MatchesIndex(_i)
						&& this._borders.Matches(_value))
					{
						matchedBorders = true;
						break;
					}

					// The counter advances for null entries too, so _i stays the border's position
					// in the list; with [null, b] the border b is checked with index 1.
					_i++;
				}

				if (!matchedBorders)
				{
					return false;
				}
			}

			// An $or with no non-null entries never sets matchedOr and so rejects the cell.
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

			// Negation is evaluated after all other conditions, so it can only turn a match into a
			// rejection.
			if (this._not != null)
			{
				if (this._not.Matches(cache)) return false;
			}

			return true;
		}
	}
}
