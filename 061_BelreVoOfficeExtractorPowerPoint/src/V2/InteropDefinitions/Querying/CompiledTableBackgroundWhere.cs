/*
 * Compiles a TableBackgroundWhere query into an immutable matcher and tests cached table
 * backgrounds against it. From converts the fill, picture, reflection and shadow sub-queries and
 * the $or, $and and $not branches recursively, so the whole tree is built once before any
 * matching. Matches then checks each set condition in a fixed order and returns false at the first
 * one that fails.
 */
using System;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	public sealed class CompiledTableBackgroundWhere
	{
		private readonly CompiledFillFormatWhere _fill;
		private readonly CompiledPictureFormatWhere _picture;
		private readonly CompiledReflectionFormatWhere _reflection;
		private readonly CompiledShadowFormatWhere _shadow;
		/// <summary>
		/// Null means the branch was absent; a non-null array may still hold null entries, which
		/// both matchers skip.
		/// </summary>
		private readonly CompiledTableBackgroundWhere[] _or;
		private readonly CompiledTableBackgroundWhere[] _and;
		private readonly CompiledTableBackgroundWhere _not;

		#region Constructor

		private CompiledTableBackgroundWhere(CompiledFillFormatWhere fill,
			CompiledPictureFormatWhere picture,
			CompiledReflectionFormatWhere reflection,
			CompiledShadowFormatWhere shadow,
			CompiledTableBackgroundWhere[] or,
			CompiledTableBackgroundWhere[] and,
			CompiledTableBackgroundWhere not)
		{
			this._fill = fill;
			this._picture = picture;
			this._reflection = reflection;
			this._shadow = shadow;
			this._or = or;
			this._and = and;
			this._not = not;
		}
		#endregion
		/// <summary>
		/// Returns null for a null query, so a missing sub-query compiles to a null field that the
		/// matchers treat as no condition; Or and And elements go through this same method, so null
		/// elements stay null.
		/// </summary>
		public static CompiledTableBackgroundWhere From(TableBackgroundWhere where)
		{
			if (where is null) return null;
			return new CompiledTableBackgroundWhere(CompiledFillFormatWhere.From(where.Fill),
				CompiledPictureFormatWhere.From(where.Picture),
				CompiledReflectionFormatWhere.From(where.Reflection),
				CompiledShadowFormatWhere.From(where.Shadow),
				where.Or != null ? Array.ConvertAll(where.Or, w => From(w)) : null,
				where.And != null ? Array.ConvertAll(where.And, w => From(w)) : null,
				From(where.Not));
		}

		/// <summary>
		/// Only the $or and $and branches take part, so with neither set every index is accepted;
		/// $not is not consulted here.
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

				// An empty $or array, or one holding only null entries, leaves matchedOr false, so
				// the whole query fails.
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


		public bool Matches(ICachedTableBackground cache)
		{
			// A condition on a sub-object that the cache reports as null counts as a failed match
			// rather than being skipped.
			if (this._fill != null)
			{
				var _value = cache.Fill;
				if (_value is null) return false;
				if (!this._fill.Matches(_value)) return false;
			}

			if (this._picture != null)
			{
				var _value = cache.Picture;
				if (_value is null) return false;
				if (!this._picture.Matches(_value)) return false;
			}

			if (this._reflection != null)
			{
				var _value = cache.Reflection;
				if (_value is null) return false;
				if (!this._reflection.Matches(_value)) return false;
			}

			if (this._shadow != null)
			{
				var _value = cache.Shadow;
				if (_value is null) return false;
				if (!this._shadow.Matches(_value)) return false;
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

			// Negation runs last, after every positive condition has passed; a $not subtree that
			// matches the same cache rejects it.
			if (this._not != null)
			{
				if (this._not.Matches(cache)) return false;
			}

			return true;
		}
	}
}
