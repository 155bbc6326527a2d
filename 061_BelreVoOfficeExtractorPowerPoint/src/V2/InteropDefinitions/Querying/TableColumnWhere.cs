using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	/// <summary>
	/// JSON-deserialized query for a table column. Null properties impose no condition.
	/// </summary>
	public class TableColumnWhere : IQueryNode
	{
		/// <summary>
		/// Gets or sets the condition(s) for a table column&apos;s parent table.
		/// </summary>
		public TableWhere ParentTable { get; set; }

		/// <summary>
		/// Gets or sets the condition(s) for the table column&apos;s index.
		/// </summary>
		public IntPredicate Index { get; set; }

		/// <summary>
		/// Gets or sets the condition(s) for the table column&apos;s width.
		/// </summary>
		public FloatPredicate Width { get; set; }

		/// <summary>
		/// Gets or sets the condition(s) for the table column&apos;s <see cref="TableCell"/> objects.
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
		public TableColumnWhere[] Or { get; set; }

		/// <summary>
		/// Gets or sets logical AND condition(s).
		/// </summary>
		[JsonProperty(PropertyName = "$and")]
		public TableColumnWhere[] And { get; set; }

		/// <summary>
		/// Gets or sets logical negation condition(s).
		/// </summary>
		[JsonProperty(PropertyName = "$not")]
		public TableColumnWhere Not { get; set; }

		#endregion

		/// <summary>
		/// Unrecognized JSON keys are collected here rather than dropped.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		/// <summary>
		/// Lists only nested query nodes. Index, Width and CellsCount are predicates, so they are
		/// not walked. Or and And keys keep the original array index even when null entries are
		/// skipped.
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
