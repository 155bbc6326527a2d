/*
 * Turns a ChartPlotAreaWhere into a tree held in readonly fields and tests ICachedChartPlotArea
 * values against it. From passes the eight double predicates through unchanged and converts the
 * $or, $and and $not branches recursively. The private constructor leaves From as the only way to
 * build an instance. Matches checks the measurements first and then the logical branches, stopping
 * at the first failure, while MatchesIndex walks only $or and $and.
 */
using System;

using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	/// <summary>
	/// A compiled ChartPlotArea where clause with pre-compiled predicates for efficient repeated matching.
	/// </summary>
	public sealed class CompiledChartPlotAreaWhere
	{
		// Position predicates
		private readonly DoublePredicate? _top;
		
		private readonly DoublePredicate? _left;
		
		// Size predicates
		private readonly DoublePredicate? _width;
		
		private readonly DoublePredicate? _height;
		
		// Inside predicates
		private readonly DoublePredicate? _insideTop;
		
		private readonly DoublePredicate? _insideLeft;
		
		private readonly DoublePredicate? _insideWidth;
		
		private readonly DoublePredicate? _insideHeight;
		
		// Logical operators
		private readonly CompiledChartPlotAreaWhere[]? _or;
		
		private readonly CompiledChartPlotAreaWhere[]? _and;
		
		private readonly CompiledChartPlotAreaWhere? _not;
		
		private CompiledChartPlotAreaWhere(
			DoublePredicate? top,
			DoublePredicate? left,
			DoublePredicate? width,
			DoublePredicate? height,
			DoublePredicate? insideTop,
			DoublePredicate? insideLeft,
			DoublePredicate? insideWidth,
			DoublePredicate? insideHeight,
			CompiledChartPlotAreaWhere[]? or,
			CompiledChartPlotAreaWhere[]? and,
			CompiledChartPlotAreaWhere? not)
		{
			_top = top;
			_left = left;
			_width = width;
			_height = height;
			_insideTop = insideTop;
			_insideLeft = insideLeft;
			_insideWidth = insideWidth;
			_insideHeight = insideHeight;
			_or = or;
			_and = and;
			_not = not;
		}
		
		/// <summary>
		/// Creates a compiled where clause from a regular where clause.
		/// </summary>
		public static CompiledChartPlotAreaWhere? From(ChartPlotAreaWhere? where)
		{
			if (where == null)
				return null;
			
			// Array.ConvertAll keeps null slots as null because From(null) returns null, which is
			// why both match methods test each clause for null.
			return new CompiledChartPlotAreaWhere(
				top: where.Top,
				left: where.Left,
				width: where.Width,
				height: where.Height,
				insideTop: where.InsideTop,
				insideLeft: where.InsideLeft,
				insideWidth: where.InsideWidth,
				insideHeight: where.InsideHeight,
				or: where.Or != null ? Array.ConvertAll(where.Or, w => From(w)) : null,
				and: where.And != null ? Array.ConvertAll(where.And, w => From(w)) : null,
				not: From(where.Not));
		}
		
		/// <summary>
		/// Checks if an index matches this compiled where clause (only checks index predicates).
		/// </summary>
		public bool MatchesIndex(int index)
		{
			// A clause with neither $or nor $and returns true here. An empty or all-null $or array
			// returns false because orMatch is never set.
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
					// Null $and slots are ignored, so an empty or all-null $and array passes.
					if (clause != null && !clause.MatchesIndex(index))
						return false;
				}
			}
			
			return true;
		}
		
		/// <summary>
		/// Checks if a cache matches this compiled where clause.
		/// </summary>
		public bool Matches(ICachedChartPlotArea cache)
		{
			// Check position predicates
			if (_top != null && !_top.Matches(cache.Top))
				return false;
			
			// Each null predicate is skipped. The first failing one returns false without
			// evaluating $or, $and or $not.
			if (_left != null && !_left.Matches(cache.Left))
				return false;
			
			// Check size predicates
			if (_width != null && !_width.Matches(cache.Width))
				return false;
			
			if (_height != null && !_height.Matches(cache.Height))
				return false;
			
			// Check inside predicates
			if (_insideTop != null && !_insideTop.Matches(cache.InsideTop))
				return false;
			
			if (_insideLeft != null && !_insideLeft.Matches(cache.InsideLeft))
				return false;
			
			if (_insideWidth != null && !_insideWidth.Matches(cache.InsideWidth))
				return false;
			
			if (_insideHeight != null && !_insideHeight.Matches(cache.InsideHeight))
				return false;
			
			// Check logical operators
			if (_or != null)
			{
				// At least one non-null $or clause must match. For example, if the first clause
				// fails on Top and the second sets no predicates, the second returns true and the
				// loop stops.
				bool orMatch = false;
				foreach (var clause in _or)
				{
					if (clause != null && clause.Matches(cache))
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
					if (clause != null && !clause.Matches(cache))
						return false;
				}
			}
			
			// A $not holding a clause with no fields set rejects every cache, since that clause
			// matches anything.
			if (_not != null && _not.Matches(cache))
				return false;
			
			return true;
		}
	}
}
