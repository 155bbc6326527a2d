using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying
{
	/// <summary>
	/// JSON-deserialized query for a table cell. Properties left null impose no condition.
	/// </summary>
	public class TableCellWhere : IQueryNode
	{
		/// <summary>
		/// Gets or sets the condition(s) for a table cell&apos;s parent row.
		/// </summary>
		public TableRowWhere ParentRow { get; set; }

		/// <summary>
		/// Gets or sets the condition(s) for a table cell&apos;s parent column.
		/// </summary>
		public TableColumnWhere ParentColumn { get; set; }

		/// <summary>
		/// Gets or sets the table cell&apos;s index in the parent row.
		/// </summary>
		public IntPredicate RowIndex { get; set; }

		/// <summary>
		/// Gets or sets the table cell&apos;s index in the parent column.
		/// </summary>
		public IntPredicate ColumnIndex { get; set; }

		/// <summary>
		/// Gets or sets the condition(s) for a cell&apos;s <see cref="Shapes.Shape"/>.
		/// </summary>
		public ShapeWhere Shape { get; set; }

		/// <summary>
		/// Gets or sets the condition(s) for a to match a CellBorder element in a cell&apos;s <see cref="CellBorderWhere"/>.
		/// </summary>
		public CellBorderWhere Borders { get; set; }

		#region Logic operators

		/// <summary>
		/// Gets or sets logical OR condition(s).
		/// </summary>
		[JsonProperty(PropertyName = "$or")]
		public TableCellWhere[] Or { get; set; }

		/// <summary>
		/// Gets or sets logical AND condition(s).
		/// </summary>
		[JsonProperty(PropertyName = "$and")]
		public TableCellWhere[] And { get; set; }

		/// <summary>
		/// Gets or sets logical negation condition(s).
		/// </summary>
		[JsonProperty(PropertyName = "$not")]
		public TableCellWhere Not { get; set; }

		#endregion

		/// <summary>
		/// Keys that map to no property land here instead of failing deserialization, so callers
		/// can inspect them.
		/// </summary>
		[JsonExtensionData]
		public Dictionary<string, JToken> UnknownProperties { get; set; }

		/// <summary>
		/// Yields only non-null child query nodes, keyed by their JSON names. The index predicates
		/// are plain predicates, not query nodes, so they are not listed. Or and And entries keep
		/// their original array position in the key, so "$or[2]" still names the third entry when
		/// earlier ones are null.
		/// </summary>
		IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
		{
			if (ParentRow != null)
			{
				yield return ("parentRow", ParentRow);
			}

			if (ParentColumn != null)
			{
				yield return ("parentColumn", ParentColumn);
			}

			if (Shape != null)
			{
				yield return ("shape", Shape);
			}

			if (Borders != null)
			{
				yield return ("borders", Borders);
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
