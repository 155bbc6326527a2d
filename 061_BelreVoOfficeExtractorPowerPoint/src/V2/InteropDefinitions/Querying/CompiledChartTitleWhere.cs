using System;

using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	/// <summary>
	/// A compiled ChartTitle where clause with pre-compiled predicates for efficient repeated matching.
	/// </summary>
	public sealed class CompiledChartTitleWhere
	{
		// Content predicates
		private readonly CompiledStringPredicate? _text;
		
		// Logical operators
		private readonly CompiledChartTitleWhere[]? _or;
		
		private readonly CompiledChartTitleWhere[]? _and;
		
		private readonly CompiledChartTitleWhere? _not;
		
		/// <summary>
		/// Fields are set once here and never change, so a compiled clause can be reused across
		/// many matches.
		/// </summary>
		private CompiledChartTitleWhere(
			CompiledStringPredicate? text,
			CompiledChartTitleWhere[]? or,
			CompiledChartTitleWhere[]? and,
			CompiledChartTitleWhere? not)
		{
			_text = text;
			_or = or;
			_and = and;
			_not = not;
		}
		
		/// <summary>
		/// Creates a compiled where clause from a regular where clause.
		/// </summary>
		public static CompiledChartTitleWhere? From(ChartTitleWhere? where)
		{
			if (where == null)
				return null;
			
			// Text is compiled into a CompiledStringPredicate once here, so repeated matching does
			// not redo that work.
			return new CompiledChartTitleWhere(
				text: where.Text != null ? new CompiledStringPredicate(where.Text) : null,
				or: where.Or != null ? Array.ConvertAll(where.Or, w => From(w)) : null,
				and: where.And != null ? Array.ConvertAll(where.And, w => From(w)) : null,
				not: From(where.Not));
		}
		
		/// <summary>
		/// Checks if an index matches this compiled where clause (only checks index predicates).
		/// </summary>
		public bool MatchesIndex(int index)
		{
			// Only the $or and $and nesting is walked here, and $not is ignored; an empty or
			// all-null $or fails.
			if (_or != null)
			{
				bool orMatch = false;
				foreach (var clause in _or)
				{
					if (clause != null && clause.MatchesIndex(index))
					{
						orMatch = true;
						break;
					}
				}
				if (!orMatch) return false;
			}
			
			if (_and != null)
			{
				foreach (var clause in _and)
				{
					if (clause != null && !clause.MatchesIndex(index))
						return false;
				}
			}
			
			return true;
		}
		
		/// <summary>
		/// Checks if a cache matches this compiled where clause.
		/// </summary>
		public bool Matches(ICachedChartTitle cache)
		{
			// Check content predicates
			if (_text != null && !_text.Matches(cache.Text))
				return false;
			
			// Check logical operators
			if (_or != null)
			{
				bool orMatch = false;
				foreach (var clause in _or)
				{
					if (clause != null && clause.Matches(cache))
					{
						orMatch = true;
						break;
					}
				}
				// No non-null $or clause matched, which includes the case of an empty array.
				if (!orMatch) return false;
			}
			
			if (_and != null)
			{
				foreach (var clause in _and)
				{
					if (clause != null && !clause.Matches(cache))
						return false;
				}
			}
			
			// Inverts the full result of the nested clause.
			if (_not != null && _not.Matches(cache))
				return false;
			
			return true;
		}
	}
}
