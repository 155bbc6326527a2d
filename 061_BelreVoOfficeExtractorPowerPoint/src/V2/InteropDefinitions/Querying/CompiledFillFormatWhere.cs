/*
 * Compiles a FillFormatWhere query tree into an immutable node and tests cached fill formats
 * against it. From turns each string predicate into a CompiledStringPredicate, keeps the bool, int
 * and float predicates as they are, compiles nested color and gradient stop queries through their
 * own From methods, and recurses into the $or, $and and $not children. Matches treats every set
 * condition as part of one conjunction and returns false at the first one that fails, while unset
 * (null) conditions are skipped. MatchesIndex lets a parent collection ask which item positions a
 * node accepts, and it looks only at the $or and $and children. All fields are readonly and set
 * once by the constructor, so evaluation keeps no per-call state.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	/// <summary>
	/// Thread-safe compiled query node for evaluating cached copies of Microsoft.Office.Interop.PowerPoint.FillFormat objects.
	/// To compile a <see cref="FillFormatWhere"/> into a compiled node, use <see cref="From"/>.
	/// </summary>
	public sealed class CompiledFillFormatWhere
	{
		/// <summary>
		/// A null predicate means the condition was not given in the query, and Matches skips it.
		/// </summary>
		private readonly CompiledStringPredicate _type; //can be null
		private readonly BoolPredicate _visible; //can be null
		private readonly FloatPredicate _transparency; //can be null
		private readonly BoolPredicate _rotateWithShape; //can be null
		private readonly CompiledStringPredicate _pattern; //can be null
		private readonly CompiledStringPredicate _gradientColorType; //can be null
		private readonly CompiledStringPredicate _gradientStyle; //can be null
		private readonly IntPredicate _gradientVariant; //can be null
		private readonly FloatPredicate _gradientAngle; //can be null
		private readonly CompiledStringPredicate _textureName; //can be null
		private readonly CompiledStringPredicate _textureType; //can be null
		private readonly CompiledStringPredicate _textureAlignment; //can be null
		private readonly FloatPredicate _textureOffsetX; //can be null
		private readonly FloatPredicate _textureOffsetY; //can be null
		private readonly FloatPredicate _textureHorizontalScale; //can be null
		private readonly FloatPredicate _textureVerticalScale; //can be null
		private readonly BoolPredicate _textureTile; //can be null
		/// <summary>
		/// When set, a cache whose ForeColor is null fails the match instead of being skipped.
		/// </summary>
		private readonly CompiledColorFormatWhere _foreColor; //may be null
		private readonly CompiledColorFormatWhere _backColor; //may be null
		/// <summary>
		/// Applied to the GradientStops collection, where at least one stop must match by both
		/// position and content.
		/// </summary>
		private readonly CompiledGradientStopWhere _gradientStops; //may be null
		/// <summary>
		/// Entries can be null, and both MatchesIndex and Matches skip null entries.
		/// </summary>
		private readonly CompiledFillFormatWhere[] _or; //can be null
		private readonly CompiledFillFormatWhere[] _and; //can be null
		private readonly CompiledFillFormatWhere _not; //can be null

		private CompiledFillFormatWhere(CompiledStringPredicate type,
			BoolPredicate visible,
			FloatPredicate transparency,
			BoolPredicate rotateWithShape,
			CompiledStringPredicate pattern,
			CompiledStringPredicate gradientColorType,
			CompiledStringPredicate gradientStyle,
			IntPredicate gradientVariant,
			FloatPredicate gradientAngle,
			CompiledStringPredicate textureName,
			CompiledStringPredicate textureType,
			CompiledStringPredicate textureAlignment,
			FloatPredicate textureOffsetX,
			FloatPredicate textureOffsetY,
			FloatPredicate textureHorizontalScale,
			FloatPredicate textureVerticalScale,
			BoolPredicate textureTile,
			CompiledColorFormatWhere foreColor,
			CompiledColorFormatWhere backColor,
			CompiledGradientStopWhere gradientStops,
			CompiledFillFormatWhere[] or,
			CompiledFillFormatWhere[] and,
			CompiledFillFormatWhere not)
		{
			_type = type;
			_visible = visible;
			_transparency = transparency;
			_rotateWithShape = rotateWithShape;
			_pattern = pattern;
			_gradientColorType = gradientColorType;
			_gradientStyle = gradientStyle;
			_gradientVariant = gradientVariant;
			_gradientAngle = gradientAngle;
			_textureName = textureName;
			_textureType = textureType;
			_textureAlignment = textureAlignment;
			_textureOffsetX = textureOffsetX;
			_textureOffsetY = textureOffsetY;
			_textureHorizontalScale = textureHorizontalScale;
			_textureVerticalScale = textureVerticalScale;
			_textureTile = textureTile;
			_foreColor = foreColor;
			_backColor = backColor;
			_gradientStops = gradientStops;
			_or = or;
			_and = and;
			_not = not;
		}

		/// <summary>
		/// Compiles a <see cref="FillFormatWhere"/> into a new <see cref="CompiledFillFormatWhere"/>.
		/// </summary>
		/// <param name="where">The query to compile.</param>
		/// <returns>A compiled query node, or null if <paramref name="where"/> is null.</returns>
		public static CompiledFillFormatWhere From(FillFormatWhere where)
		{
			if (where == null)
			{
				return null;
			}

			// String predicates are compiled once here so that every Matches call reuses the
			// compiled form.
			var type = where.Type is null ? null : new CompiledStringPredicate(where.Type);
			// Non-string predicates are stored by reference from the source query, with no compile
			// step.
			var visible = where.Visible;
			var transparency = where.Transparency;
			var rotateWithShape = where.RotateWithShape;
			var pattern = where.Pattern is null ? null : new CompiledStringPredicate(where.Pattern);
			var gradientColorType = where.GradientColorType is null ? null : new CompiledStringPredicate(where.GradientColorType);
			var gradientStyle = where.GradientStyle is null ? null : new CompiledStringPredicate(where.GradientStyle);
			var gradientVariant = where.GradientVariant;
			var gradientAngle = where.GradientAngle;
			var textureName = where.TextureName is null ? null : new CompiledStringPredicate(where.TextureName);
			var textureType = where.TextureType is null ? null : new CompiledStringPredicate(where.TextureType);
			var textureAlignment = where.TextureAlignment is null ? null : new CompiledStringPredicate(where.TextureAlignment);
			var textureOffsetX = where.TextureOffsetX;
			var textureOffsetY = where.TextureOffsetY;
			var textureHorizontalScale = where.TextureHorizontalScale;
			var textureVerticalScale = where.TextureVerticalScale;
			var textureTile = where.TextureTile;
			// CompiledColorFormatWhere.From returns null for a missing sub-query, leaving the
			// condition unset.
			var foreColor = CompiledColorFormatWhere.From(where.ForeColor);
			var backColor = CompiledColorFormatWhere.From(where.BackColor);
			var gradientStops = CompiledGradientStopWhere.From(where.GradientStops);
			// Array.ConvertAll keeps the length and order, and a null entry compiles to null
			// through the null check in From.
			var or = where.Or == null ? null : Array.ConvertAll(where.Or, w => From(w));
			var and = where.And == null ? null : Array.ConvertAll(where.And, w => From(w));
			// From(null) returns null, so an absent $not stays unset.
			var not = From(where.Not);
			return new CompiledFillFormatWhere(type, visible, transparency, rotateWithShape, pattern, gradientColorType, gradientStyle, gradientVariant, gradientAngle, textureName, textureType, textureAlignment, textureOffsetX, textureOffsetY, textureHorizontalScale, textureVerticalScale, textureTile, foreColor, backColor, gradientStops, or, and, not);
		}

		/// <summary>
		/// Determines whether this query node matches a collection item index.
		/// </summary>
		/// <param name="index">The collection item index.</param>
		/// <returns>A value indicating whether the collection item index matches.</returns>
		public bool MatchesIndex(int index)
		{
			// A node with neither list accepts every index. An empty $or array rejects every
			// index, because no entry can set match to true.
			if (_or != null)
			{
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
				// An empty $and array, or one holding only null entries, accepts the index.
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
		/// <param name="cache">The Microsoft.Office.Interop.PowerPoint.FillFormat cache object.</param>
		/// <returns>A value indicating whether the cache matches the query.</returns>
		public bool Matches(ICachedFillFormat cache)
		{
			// Enum-valued properties are compared by their ToString name. The null-conditional
			// passes null to the predicate when the cached value is absent.
			if (_type != null && !_type.Matches(cache.Type?.ToString()))
				return false;

			if (_visible != null && !_visible.Matches(cache.Visible))
				return false;

			if (_transparency != null && !_transparency.Matches(cache.Transparency))
				return false;

			if (_rotateWithShape != null && !_rotateWithShape.Matches(cache.RotateWithShape))
				return false;

			if (_pattern != null && !_pattern.Matches(cache.Pattern?.ToString()))
				return false;

			if (_gradientColorType != null && !_gradientColorType.Matches(cache.GradientColorType?.ToString()))
				return false;

			if (_gradientStyle != null && !_gradientStyle.Matches(cache.GradientStyle?.ToString()))
				return false;

			if (_gradientVariant != null && !_gradientVariant.Matches(cache.GradientVariant))
				return false;

			if (_gradientAngle != null && !_gradientAngle.Matches(cache.GradientAngle))
				return false;

			if (_textureName != null && !_textureName.Matches(cache.TextureName))
				return false;

			if (_textureType != null && !_textureType.Matches(cache.TextureType?.ToString()))
				return false;

			if (_textureAlignment != null && !_textureAlignment.Matches(cache.TextureAlignment?.ToString()))
				return false;

			if (_textureOffsetX != null && !_textureOffsetX.Matches(cache.TextureOffsetX))
				return false;

			if (_textureOffsetY != null && !_textureOffsetY.Matches(cache.TextureOffsetY))
				return false;

			if (_textureHorizontalScale != null && !_textureHorizontalScale.Matches(cache.TextureHorizontalScale))
				return false;

			if (_textureVerticalScale != null && !_textureVerticalScale.Matches(cache.TextureVerticalScale))
				return false;

			if (_textureTile != null && !_textureTile.Matches(cache.TextureTile))
				return false;

			// The value is read once into a local, and a missing nested object fails this
			// condition.
			if (_foreColor != null)
			{
				var value = cache.ForeColor;
				if (value == null || !_foreColor.Matches(value))
					return false;
			}

			if (_backColor != null)
			{
				var value = cache.BackColor;
				if (value == null || !_backColor.Matches(value))
					return false;
			}

			if (_gradientStops != null)
			{
				var items = cache.GradientStops;
				// A null collection cannot contain a matching stop, so the condition fails.
				if (items == null)
					return false;

				var match = false;
				var index = 0;
				// The index is the item's position in the enumeration and counts null items too.
				// For items [null, A, B], A is checked at index 1 and B at index 2.
				foreach (var item in items)
				{
					// The index test runs first and is cheap, so stops at rejected positions skip
					// the content test. The first stop that passes both ends the loop.
					if (item != null && _gradientStops.MatchesIndex(index) && _gradientStops.Matches(item))
					{
						match = true;
						break;
					}
					index++;
				}
				if (!match)
					return false;
			}

			// $or is checked after the field conditions and combined with them by AND. It passes
			// only if at least one non-null sub-node matches the same cache.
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

			if (_and != null)
			{
				foreach (var where in _and)
				{
					// Each non-null sub-node must match. One failure returns false at once, and
					// the remaining entries are not evaluated.
					if (where != null && !where.Matches(cache))
						return false;
				}
			}

			// $not rejects the cache when its sub-node matches. A node holding only $not therefore
			// matches every cache that the sub-node rejects.
			if (_not != null && _not.Matches(cache))
				return false;

			// Every set condition has passed. A node compiled from an empty query matches any
			// cache.
			return true;
		}
	}
}
