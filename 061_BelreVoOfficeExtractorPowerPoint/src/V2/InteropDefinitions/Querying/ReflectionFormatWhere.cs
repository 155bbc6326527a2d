/*
 * Defines the JSON query shape for filtering reflection formats, and a compiled form that tests a
 * cached reflection format. Newtonsoft.Json fills ReflectionFormatWhere, mapping the $or, $and and
 * $not keys to the logical properties and keeping any other unrecognized key in UnknownProperties.
 * CompiledReflectionFormatWhere.From copies the float predicates as they are, wraps the string
 * predicate and compiles the logical children recursively. Matches applies the field predicates
 * first and the logical children last, stopping at the first failure.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using BelreVo.Containers;
using BelreVo.OfficeExtractor.PowerPoint.Core.Data;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Caching;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using PowerPoint = Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	public class ReflectionFormatWhere : IQueryNode
	{
		// Public properties
		public StringPredicate Type { get; set; }
		public FloatPredicate Transparency { get; set; }
		public FloatPredicate Size { get; set; }
		public FloatPredicate Blur { get; set; }
		public FloatPredicate Offset { get; set; }
		[JsonProperty("$or")]
		public ReflectionFormatWhere[] Or { get; set; }
		[JsonProperty("$and")]
		public ReflectionFormatWhere[] And { get; set; }
		[JsonProperty("$not")]
		public ReflectionFormatWhere Not { get; set; }
		/// <summary>
		/// JsonExtensionData gathers JSON keys that match no property here, so unrecognized keys
		/// end up in this dictionary instead of being discarded.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, Newtonsoft.Json.Linq.JToken> UnknownProperties { get; set; }

		// Interface methods
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			// Only nested query nodes are yielded, each with a path label; null entries are
			// skipped but the label keeps the original array position, so with a null at index 0
			// the next child is labelled $or[1].
			if (Or != null) { for (var i = 0; i < Or.Length; i++) { if (Or[i] != null) { yield return ($"$or[{i}]", Or[i]); } } }
			if (And != null) { for (var i = 0; i < And.Length; i++) { if (And[i] != null) { yield return ($"$and[{i}]", And[i]); } } }
			if (Not != null) { yield return ("$not", Not); }
		}
	}

	public sealed class CompiledReflectionFormatWhere
	{
		// Private fields
		private readonly CompiledStringPredicate _type;
		private readonly FloatPredicate _transparency;
		private readonly FloatPredicate _size;
		private readonly FloatPredicate _blur;
		private readonly FloatPredicate _offset;
		private readonly CompiledReflectionFormatWhere[] _or;
		private readonly CompiledReflectionFormatWhere[] _and;
		private readonly CompiledReflectionFormatWhere _not;

		// Private constructor
		private CompiledReflectionFormatWhere(CompiledStringPredicate type, FloatPredicate transparency, FloatPredicate size, FloatPredicate blur, FloatPredicate offset, CompiledReflectionFormatWhere[] or, CompiledReflectionFormatWhere[] and, CompiledReflectionFormatWhere not)
		{
			_type = type;
			_transparency = transparency;
			_size = size;
			_blur = blur;
			_offset = offset;
			_or = or;
			_and = and;
			_not = not;
		}

		// Public static methods
		public static CompiledReflectionFormatWhere From(ReflectionFormatWhere where)
		{
			if (where == null) { return null; }

			// Only the string predicate needs a compiled wrapper; the float predicates are stored
			// and later called directly.
			return new CompiledReflectionFormatWhere(where.Type != null ? new CompiledStringPredicate(where.Type) : null, where.Transparency, where.Size, where.Blur, where.Offset, where.Or != null ? Array.ConvertAll(where.Or, w => From(w)) : null, where.And != null ? Array.ConvertAll(where.And, w => From(w)) : null, From(where.Not));
		}

		// Public methods
		public bool MatchesIndex(Int32 index)
		{
			// Some non-null $or child and all non-null $and children must accept the index; no
			// field predicate constrains the position.
			if (_or != null)
			{
				var matched = false;
				foreach (var compiledWhere in _or)
				{
					if (compiledWhere != null && compiledWhere.MatchesIndex(index))
					{
						matched = true;
						break;
					}
				}
				if (!matched) { return false; }
			}

			if (_and != null)
			{
				foreach (var compiledWhere in _and)
				{
					if (compiledWhere != null && !compiledWhere.MatchesIndex(index))
					{
						return false;
					}
				}
			}

			return true;
		}

		public bool Matches(ICachedReflectionFormat cache)
		{
			// The cached Type is compared through its string form; when it is null, the predicate
			// receives null.
			if (_type != null && !_type.Matches(cache.Type?.ToString())) { return false; }
			// Unlike a filtered sub-object, the float values go to their predicates as cached,
			// with no null check here.
			if (_transparency != null && !_transparency.Matches(cache.Transparency)) { return false; }
			if (_size != null && !_size.Matches(cache.Size)) { return false; }
			if (_blur != null && !_blur.Matches(cache.Blur)) { return false; }
			if (_offset != null && !_offset.Matches(cache.Offset)) { return false; }

			if (_or != null)
			{
				var matched = false;
				foreach (var compiledWhere in _or)
				{
					if (compiledWhere != null && compiledWhere.Matches(cache))
					{
						matched = true;
						break;
					}
				}
				if (!matched) { return false; }
			}

			if (_and != null)
			{
				foreach (var compiledWhere in _and)
				{
					if (compiledWhere != null && !compiledWhere.Matches(cache))
					{
						return false;
					}
				}
			}

			// $not is checked last; if that child matches the same cache, this filter fails.
			if (_not != null && _not.Matches(cache))
			{
				return false;
			}

			return true;
		}
	}
}
