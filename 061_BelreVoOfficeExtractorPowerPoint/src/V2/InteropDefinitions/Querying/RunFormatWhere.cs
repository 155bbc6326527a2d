/*
 * Defines the JSON query shape for filtering text run formats, and its compiled evaluator.
 * RunFormatWhere carries a language-ID string predicate, a nested font filter and the $or, $and
 * and $not combinators, and reports its nested filters through GetChildren.
 * CompiledRunFormatWhere.From compiles each part recursively and leaves absent parts null. Matches
 * tests the language ID, then the font, then the logical children, returning false on the first
 * failure.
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
	public class RunFormatWhere : IQueryNode
	{
		// Public properties
		public StringPredicate LanguageID { get; set; }
		public FontWhere Font { get; set; }
		[JsonProperty("$or")]
		public RunFormatWhere[] Or { get; set; }
		[JsonProperty("$and")]
		public RunFormatWhere[] And { get; set; }
		[JsonProperty("$not")]
		public RunFormatWhere Not { get; set; }
		[JsonExtensionData]
		public Dictionary<string, Newtonsoft.Json.Linq.JToken> UnknownProperties { get; set; }

		// Interface methods
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			// The nested font filter is yielded first, under the label "font", ahead of the
			// logical children.
			if (Font != null) { yield return ("font", Font); }
			if (Or != null) { for (var i = 0; i < Or.Length; i++) { if (Or[i] != null) { yield return ($"$or[{i}]", Or[i]); } } }
			if (And != null) { for (var i = 0; i < And.Length; i++) { if (And[i] != null) { yield return ($"$and[{i}]", And[i]); } } }
			if (Not != null) { yield return ("$not", Not); }
		}
	}

	public sealed class CompiledRunFormatWhere
	{
		// Private fields
		private readonly CompiledStringPredicate _languageID;
		private readonly CompiledFontWhere _font;
		private readonly CompiledRunFormatWhere[] _or;
		private readonly CompiledRunFormatWhere[] _and;
		private readonly CompiledRunFormatWhere _not;

		// Private constructor
		private CompiledRunFormatWhere(CompiledStringPredicate languageID, CompiledFontWhere font, CompiledRunFormatWhere[] or, CompiledRunFormatWhere[] and, CompiledRunFormatWhere not)
		{
			_languageID = languageID;
			_font = font;
			_or = or;
			_and = and;
			_not = not;
		}

		// Public static methods
		public static CompiledRunFormatWhere From(RunFormatWhere where)
		{
			if (where == null) { return null; }

			// Font goes to CompiledFontWhere.From without a null check here; Matches treats a null
			// _font as no font constraint.
			return new CompiledRunFormatWhere(where.LanguageID != null ? new CompiledStringPredicate(where.LanguageID) : null, CompiledFontWhere.From(where.Font), where.Or != null ? Array.ConvertAll(where.Or, w => From(w)) : null, where.And != null ? Array.ConvertAll(where.And, w => From(w)) : null, From(where.Not));
		}

		// Public methods
		public bool MatchesIndex(Int32 index)
		{
			// Position tests consult only the $or and $and children, so a filter with neither
			// accepts every index.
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

		public bool Matches(ICachedRunFormat cache)
		{
			// LanguageID goes to the predicate as cached, with no null check, unlike the font
			// below.
			if (_languageID != null && !_languageID.Matches(cache.LanguageID)) { return false; }
			if (_font != null)
			{
				var value = cache.Font;
				// A font filter against a run format with no cached font fails instead of being
				// skipped.
				if (value == null) { return false; }
				if (!_font.Matches(value)) { return false; }
			}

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
				// A present $or needs at least one non-null child to match; an empty array always
				// fails.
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

			// Fails when the $not child matches the same run format.
			if (_not != null && _not.Matches(cache))
			{
				return false;
			}

			return true;
		}
	}
}
