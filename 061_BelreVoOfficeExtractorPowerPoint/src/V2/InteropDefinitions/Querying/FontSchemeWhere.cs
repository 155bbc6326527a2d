using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	/// <summary>
	/// Describes a query for matching against a cached copy of a Microsoft.Office.Interop.PowerPoint.FontScheme object. To evaluate the query, it can be <see cref="CompiledFontSchemeWhere.From"/> to create a <see cref="CompiledFontSchemeWhere"/> instance which is thread-safe.
	/// </summary>
	public class FontSchemeWhere : IQueryNode
	{
		/// <summary>
		/// Predicate for matching string comparison to a MajorFont object's Microsoft.Office.Interop.PowerPoint.FontSchemeFont.Name in set.
		/// When cached, objects that match this predicate keep their Microsoft.Office.Interop.PowerPoint.FontSchemeFont.Name.
		/// </summary>
		public StringPredicate LatinMajorFont { get; set; }

		/// <summary>
		/// Predicate for matching string comparison to a MinorFont object's Microsoft.Office.Interop.PowerPoint.FontSchemeFont.Name in set.
		/// When cached, objects that match this predicate keep their Microsoft.Office.Interop.PowerPoint.FontSchemeFont.Name.
		/// </summary>
		public StringPredicate LatinMinorFont { get; set; }

		/// <summary>
		/// Predicate for matching string comparison to a MajorFont object's Microsoft.Office.Interop.PowerPoint.FontSchemeFont.Name in set.
		/// When cached, objects that match this predicate keep their Microsoft.Office.Interop.PowerPoint.FontSchemeFont.Name.
		/// </summary>
		public StringPredicate EastAsianMajorFont { get; set; }

		/// <summary>
		/// Predicate for matching string comparison to a MinorFont object's Microsoft.Office.Interop.PowerPoint.FontSchemeFont.Name in set.
		/// When cached, objects that match this predicate keep their Microsoft.Office.Interop.PowerPoint.FontSchemeFont.Name.
		/// </summary>
		public StringPredicate EastAsianMinorFont { get; set; }

		/// <summary>
		/// Predicate for matching string comparison to a MajorFont object's Microsoft.Office.Interop.PowerPoint.FontSchemeFont.Name in set.
		/// When cached, objects that match this predicate keep their Microsoft.Office.Interop.PowerPoint.FontSchemeFont.Name.
		/// </summary>
		public StringPredicate ComplexScriptMajorFont { get; set; }

		/// <summary>
		/// Predicate for matching string comparison to a MinorFont object's Microsoft.Office.Interop.PowerPoint.FontSchemeFont.Name in set.
		/// When cached, objects that match this predicate keep their Microsoft.Office.Interop.PowerPoint.FontSchemeFont.Name.
		/// </summary>
		public StringPredicate ComplexScriptMinorFont { get; set; }

		/// <summary>
		/// Query node where item must match at least one sub-node.
		/// </summary>
		[JsonProperty("$or")]
		public FontSchemeWhere[] Or { get; set; }

		/// <summary>
		/// Query node where item must match all sub-node.
		/// </summary>
		[JsonProperty("$and")]
		public FontSchemeWhere[] And { get; set; }

		/// <summary>
		/// Query node where item does not match a sub-node.
		/// </summary>
		[JsonProperty("$not")]
		public FontSchemeWhere Not { get; set; }

		/// <summary>
		/// Parsed JSON properties not recognized by this type.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		/// <summary>
		/// This yields only non-null logical children, each named with its JSON key and array
		/// position, for example "$or[2]". Field predicates are not reported as children.
		/// </summary>
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (Or != null)
			{
				for (var i = 0; i < Or.Length; i++)
				{
					// The index i is the position in the original array, so skipped nulls leave
					// gaps in the names, for example "$or[0]" followed by "$or[2]".
					if (Or[i] != null) { yield return ($"$or[{i}]", Or[i]); }
				}
			}
			if (And != null)
			{
				for (var i = 0; i < And.Length; i++)
				{
					if (And[i] != null) { yield return ($"$and[{i}]", And[i]); }
				}
			}
			// Not appears last, after all Or and And children.
			if (Not != null) { yield return ("$not", Not); }
		}
	}
}
