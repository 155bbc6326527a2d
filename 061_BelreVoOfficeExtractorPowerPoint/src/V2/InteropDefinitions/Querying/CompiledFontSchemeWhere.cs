using System;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	/// <summary>
	/// Thread-safe compiled query node for evaluating cached copies of Microsoft.Office.Interop.PowerPoint.FontScheme objects.
	/// To compile a <see cref="FontSchemeWhere"/> into a compiled node, use <see cref="From"/>.
	/// </summary>
	public sealed class CompiledFontSchemeWhere
	{
		private readonly CompiledStringPredicate _latinMajorFont; //can be null
		private readonly CompiledStringPredicate _latinMinorFont; //can be null
		private readonly CompiledStringPredicate _eastAsianMajorFont; //can be null
		private readonly CompiledStringPredicate _eastAsianMinorFont; //can be null
		private readonly CompiledStringPredicate _complexScriptMajorFont; //can be null
		private readonly CompiledStringPredicate _complexScriptMinorFont; //can be null
		private readonly CompiledFontSchemeWhere[] _or; //can be null
		private readonly CompiledFontSchemeWhere[] _and; //can be null
		private readonly CompiledFontSchemeWhere _not; //can be null

		private CompiledFontSchemeWhere(CompiledStringPredicate latinMajorFont,
			CompiledStringPredicate latinMinorFont,
			CompiledStringPredicate eastAsianMajorFont,
			CompiledStringPredicate eastAsianMinorFont,
			CompiledStringPredicate complexScriptMajorFont,
			CompiledStringPredicate complexScriptMinorFont,
			CompiledFontSchemeWhere[] or,
			CompiledFontSchemeWhere[] and,
			CompiledFontSchemeWhere not)
		{
			_latinMajorFont = latinMajorFont;
			_latinMinorFont = latinMinorFont;
			_eastAsianMajorFont = eastAsianMajorFont;
			_eastAsianMinorFont = eastAsianMinorFont;
			_complexScriptMajorFont = complexScriptMajorFont;
			_complexScriptMinorFont = complexScriptMinorFont;
			_or = or;
			_and = and;
			_not = not;
		}

		/// <summary>
		/// Compiles a <see cref="FontSchemeWhere"/> into a new <see cref="CompiledFontSchemeWhere"/>.
		/// </summary>
		/// <param name="where">The query to compile.</param>
		/// <returns>A compiled query node, or null if <paramref name="where"/> is null.</returns>
		public static CompiledFontSchemeWhere From(FontSchemeWhere where)
		{
			if (where == null)
			{
				return null;
			}

			var latinMajorFont = where.LatinMajorFont is null ? null : new CompiledStringPredicate(where.LatinMajorFont);
			var latinMinorFont = where.LatinMinorFont is null ? null : new CompiledStringPredicate(where.LatinMinorFont);
			var eastAsianMajorFont = where.EastAsianMajorFont is null ? null : new CompiledStringPredicate(where.EastAsianMajorFont);
			var eastAsianMinorFont = where.EastAsianMinorFont is null ? null : new CompiledStringPredicate(where.EastAsianMinorFont);
			var complexScriptMajorFont = where.ComplexScriptMajorFont is null ? null : new CompiledStringPredicate(where.ComplexScriptMajorFont);
			var complexScriptMinorFont = where.ComplexScriptMinorFont is null ? null : new CompiledStringPredicate(where.ComplexScriptMinorFont);
			// Null entries in Or stay null and are ignored at match time, so an Or made only of
			// nulls never matches.
			var or = where.Or == null ? null : Array.ConvertAll(where.Or, w => From(w));
			// Null entries in And stay null and are skipped at match time, adding no condition.
			var and = where.And == null ? null : Array.ConvertAll(where.And, w => From(w));
			var not = From(where.Not);
			return new CompiledFontSchemeWhere(latinMajorFont, latinMinorFont, eastAsianMajorFont, eastAsianMinorFont, complexScriptMajorFont, complexScriptMinorFont, or, and, not);
		}

		/// <summary>
		/// Determines whether this query node matches a collection item index.
		/// </summary>
		/// <param name="index">The collection item index.</param>
		/// <returns>A value indicating whether the collection item index matches.</returns>
		public bool MatchesIndex(int index)
		{
			// Index matching looks only at the Or and And groups. Font predicates and Not play no
			// part, so a node without these groups accepts any index.
			if (_or != null)
			{
				// An Or array that is empty or all null rejects every index.
				var match = false;
				foreach (var where in _or)
				{
					if (where != null && where.MatchesIndex(index))
					{
						match = true;
						break;
					}
				}
				if (!match)
					return false;
			}

			if (_and != null)
			{
				foreach (var where in _and)
				{
					if (where != null && !where.MatchesIndex(index))
						return false;
				}
			}

			return true;
		}

		/// <summary>
		/// Evaluates the query node against the cache.
		/// </summary>
		/// <param name="cache">The Microsoft.Office.Interop.PowerPoint.FontScheme cache object.</param>
		/// <returns>A value indicating whether the cache matches the query.</returns>
		public bool Matches(ICachedFontScheme cache)
		{
			// Each font predicate receives the cached name directly, which may be null. How null
			// is handled is left to the predicate. Any failing predicate ends evaluation before
			// the logical groups run.
			if (_latinMajorFont != null && !_latinMajorFont.Matches(cache.LatinMajorFont))
				return false;

			if (_latinMinorFont != null && !_latinMinorFont.Matches(cache.LatinMinorFont))
				return false;

			if (_eastAsianMajorFont != null && !_eastAsianMajorFont.Matches(cache.EastAsianMajorFont))
				return false;

			if (_eastAsianMinorFont != null && !_eastAsianMinorFont.Matches(cache.EastAsianMinorFont))
				return false;

			if (_complexScriptMajorFont != null && !_complexScriptMajorFont.Matches(cache.ComplexScriptMajorFont))
				return false;

			if (_complexScriptMinorFont != null && !_complexScriptMinorFont.Matches(cache.ComplexScriptMinorFont))
				return false;

			// Or requires at least one non-null child to match. An empty Or array makes the whole
			// node fail.
			if (_or != null)
			{
				var match = false;
				foreach (var where in _or)
				{
					if (where != null && where.Matches(cache))
					{
						match = true;
						break;
					}
				}
				if (!match)
					return false;
			}

			// And requires every non-null child to match. Null or absent entries add nothing.
			if (_and != null)
			{
				foreach (var where in _and)
				{
					if (where != null && !where.Matches(cache))
						return false;
				}
			}

			// Not is evaluated after all positive conditions and rejects the cache when its
			// subtree matches.
			if (_not != null && _not.Matches(cache))
				return false;

			return true;
		}
	}
}
