using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	/// <summary>
	/// JSON-deserialized query for a table row. Null properties impose no condition.
	/// </summary>
	public class TableRowWhere : IQueryNode
	{
		/// <summary>
		/// Gets or sets the condition(s) for a table row&apos;s parent table.
		/// </summary>
		public TableWhere ParentTable { get; set; }

		/// <summary>
		/// Gets or sets the condition(s) for the table row&apos;s index.
		/// </summary>
		public IntPredicate Index { get; set; }

		/// <summary>
		/// Gets or sets the condition(s) for the table row&apos;s height.
		/// </summary>
		public FloatPredicate Height { get; set; }

		/// <summary>
		/// Gets or sets the condition(s) for the table row&apos;s <see cref="TableCell"/> objects.
		/// </summary>
		public TableCellWhere Cells { get; set; }

		/// <summary>
		/// Gets or sets the condition(s) for the <see cref="Cells"/> count.
		/// </summary>
		public IntPredicate CellsCount { get; set; }

		#region Logic operators

		/// <summary>
		/// Gets or sets logical OR condition(s).
		/// </summary>
		[JsonProperty(PropertyName = "$or")]
		public TableRowWhere[] Or { get; set; }

		/// <summary>
		/// Gets or sets logical AND condition(s).
		/// </summary>
		[JsonProperty(PropertyName = "$and")]
		public TableRowWhere[] And { get; set; }

		/// <summary>
		/// Gets or sets logical negation condition(s).
		/// </summary>
		[JsonProperty(PropertyName = "$not")]
		public TableRowWhere Not { get; set; }

		#endregion

		/// <summary>
		/// Collects JSON keys with no matching property.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		/// <summary>
		/// Yields non-null nested query nodes only, and predicates are excluded. Array keys keep
		/// their original positions when null entries are skipped.
		/// </summary>
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (ParentTable != null)
			{
				yield return ("parentTable", ParentTable);
			}

			if (Cells != null)
			{
				yield return ("cells", Cells);
			}

			if (Or != null)
			{
				for (int i = 0; i < Or.Length; i++)
				{
					if (Or[i] != null)
					{
						yield return ($"$or[{i}]", Or[i]);
					}
				}
			}

			if (And != null)
			{
				for (int i = 0; i < And.Length; i++)
				{
					if (And[i] != null)
					{
						yield return ($"$and[{i}]", And[i]);
					}
				}
			}

			if (Not != null)
			{
				yield return ("$not", Not);
			}
		}
	}
}
