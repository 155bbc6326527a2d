/*
 * Compiles a PresentationSourceWhere query into a matcher over a presentation's cached full name
 * and path, combining those two string conditions with nested $or, $and and $not subtrees. From
 * copies the tree once, and null entries stay null. Matches evaluates the result against an
 * ICachedPresentationSource and stops at the first condition that fails, and any condition left
 * null imposes nothing.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	public sealed class CompiledPresentationSourceWhere
	{
		private readonly CompiledStringPredicate _fullName;
		private readonly CompiledStringPredicate _path;
		private readonly CompiledPresentationSourceWhere[] _or;
		private readonly CompiledPresentationSourceWhere[] _and;
		private readonly CompiledPresentationSourceWhere _not;
		private CompiledPresentationSourceWhere(CompiledStringPredicate fullName, CompiledStringPredicate path, CompiledPresentationSourceWhere[] or, CompiledPresentationSourceWhere[] and, CompiledPresentationSourceWhere not)
		{
			_fullName = fullName;
			_path = path;
			_or = or;
			_and = and;
			_not = not;
		}
		public static CompiledPresentationSourceWhere From(PresentationSourceWhere where)
		{
			if (where == null) return null;
			return new CompiledPresentationSourceWhere(where.FullName == null ? null : new CompiledStringPredicate(where.FullName), where.Path == null ? null : new CompiledStringPredicate(where.Path), where.Or == null ? null : Array.ConvertAll(where.Or, w => From(w)), where.And == null ? null : Array.ConvertAll(where.And, w => From(w)), From(where.Not));
		}
		/// <summary>
		/// Looks only at the $or and $and children, and the name, path and $not conditions play no
		/// part, so a leaf node accepts every index.
		/// </summary>
		public bool MatchesIndex(int index)
		{
			if (_or != null)
			{
				var matched = false;
				foreach (var child in _or)
				{
					if (child != null && child.MatchesIndex(index))
					{
						matched = true;
						break;
					}
				}
				if (!matched) return false;
			}
			if (_and != null)
			{
				foreach (var child in _and)
				{
					if (child != null && !child.MatchesIndex(index)) return false;
				}
			}
			return true;
		}
		public bool Matches(ICachedPresentationSource cache)
		{
			// Each string check must pass when it is set, so a query with only FullName set
			// ignores Path entirely.
			if (_fullName != null && !_fullName.Matches(cache.FullName)) return false;
			if (_path != null && !_path.Matches(cache.Path)) return false;
			// An empty $or array leaves matched false and rejects, while null children are skipped
			// in both $or and $and.
			if (_or != null)
			{
				var matched = false;
				foreach (var child in _or)
				{
					if (child != null && child.Matches(cache))
					{
						matched = true;
						break;
					}
				}
				if (!matched) return false;
			}
			if (_and != null)
			{
				foreach (var child in _and)
				{
					if (child != null && !child.Matches(cache)) return false;
				}
			}
			// Returns false when the $not subtree matches the same cache.
			if (_not != null && _not.Matches(cache)) return false;
			return true;
		}
	}
}
