using Newtonsoft.Json;
using System.Linq;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
	/// <summary>
	/// A datasource with some properties that are local to a particular reference.
	/// </summary>
	[JsonObject(MemberSerialization.OptIn)]
	public sealed class DataSourceReference : System.IEquatable<DataSourceReference>
	{
		/// <summary>
		/// A flag to indicate whether this reference has been generated at runtime.
		/// </summary>
		private readonly bool _isDynamicallyGenerated;
		
		/// <summary>
		/// A flag to indicate whether this reference has been generated at runtime.
		/// </summary>
		public bool IsDynamicallyGenerated
		{
			get
			{
				return _isDynamicallyGenerated;
			}
		}
		
		public DataSourceDescriptor DataSource
		{
			get
			{
				return _dataSource;
			}
		}

		[JsonProperty("DataSource")]
		private readonly DataSourceDescriptor _dataSource;

		/// <summary>
		/// True if the data source is the primary source for this draw style,
		/// otherwise false.
		/// </summary>
		public bool IsPrimary
		{
			get
			{
				return _isPrimary;
			}
		}

		/// <summary>
		/// True if the data source should appear in the report view as a separate data
		/// block.
		/// </summary>
		public bool IsShownInReportView
		{
			get
			{
				return _isShownInReportView;
			}
		}

		/// <summary>
		/// True if the data from this source may appear as one field on a row that contains
		/// data from other sources, false if this source always appears as a non-blank
		/// row by itself.  (Distinguishes between data coming only from CQ_CUSTOM_COLUMN and
		/// CQ_CUSTOM_ROW.)
		/// </summary>
		public bool IsReportViewOptional
		{
			get
			{
				return _isReportViewOptional;
			}
		}
		
		/// <summary>
		/// Description of the roles data from this source's columns plays in a chart.
		/// Typical values are "main_y" for the primary y-axis column and
		///  "highlow_line_band" for the start or end dates for a highlow band.
		/// Among columns from the same source, several may have the same role.
		/// Has no null keys or values; not null.
		/// </summary>
		public IDictionary<string, string> DrawStyleRoles
		{
			get
			{
				// A fresh copy on every read; changing the returned dictionary never affects this
				// instance.
				return new Dictionary<string, string>(_drawStyleRoles); //defensive copy
			}
		}

		/// <summary>
		/// Description of the roles data from this source's columns plays in a chart.
		/// Typical values are "main_y" for the primary y-axis column and
		///  "highlow_line_band" for the start or end dates for a highlow band.
		/// Among columns from the same source, several may have the same role.
		/// Has no null keys or values; not null.
		/// </summary>
		[JsonProperty("DrawStyleRoles")]
		private readonly IDictionary<string, string> _drawStyleRoles;

		[JsonProperty("IsPrimary")]
		private readonly bool _isPrimary;

		[JsonProperty("IsShownInReportView")]
		private readonly bool _isShownInReportView;

		[JsonProperty("IsReportViewOptional")]
		private readonly bool _isReportViewOptional;

		[JsonConstructor]
		public DataSourceReference(DataSourceDescriptor dataSource, bool isPrimary, bool isShownInReportView, bool isReportViewOptional, IDictionary<string, string> drawStyleRoles, bool isDynamicallyGenerated = false)
		{
			Contract.Requires(dataSource != null);
			Contract.Requires(drawStyleRoles != null);

			// Set before the other fields and then overwritten by the parameter at the end, so the
			// stored value is always the one passed in.
			_isShownInReportView = true;

			_dataSource = dataSource;
			_isPrimary = isPrimary;
			_isDynamicallyGenerated = isDynamicallyGenerated;
			_isReportViewOptional = isReportViewOptional;
			// Copied so that later changes to the caller's dictionary cannot alter this reference
			// or its hash code.
			_drawStyleRoles = new Dictionary<string, string>(drawStyleRoles);//defensive copy

			_isShownInReportView = isShownInReportView;
		}

		public override bool Equals(object obj)
		{
			return Equals(obj as DataSourceReference);
		}

		/// <summary>
		/// Equality ignores IsDynamicallyGenerated, so a runtime-generated reference equals a
		/// stored one with the same data.
		/// </summary>
		public bool Equals(DataSourceReference other)
		{
			if(other == null)
				return false;

			return DataSource == other.DataSource
				&& IsPrimary == other.IsPrimary
				&& IsReportViewOptional == other.IsReportViewOptional
				&& IsShownInReportView == other.IsShownInReportView
				&& this._drawStyleRoles.Count == other._drawStyleRoles.Count
				&& !this._drawStyleRoles.Except(other._drawStyleRoles).Any();
		}

		public override int GetHashCode()
		{
			int hash = this.DataSource.GetHashCode();
			// Unchecked lets the repeated multiply by 17 wrap on overflow instead of throwing.
			unchecked
			{
				hash *= 17;
				hash ^= this.IsPrimary.GetHashCode();

				hash *= 17;
				hash ^= this.IsShownInReportView.GetHashCode();

				hash *= 17;
				hash ^= this.IsReportViewOptional.GetHashCode();

				// XOR over the pairs does not depend on dictionary order, which keeps the hash in
				// line with the order-free Equals.
				hash = this._drawStyleRoles.Aggregate(hash * 17, (h, kv) =>
					{
						return h ^ kv.GetHashCode();
					});
			}
			
			return hash;
		}
		
		public static bool operator ==(DataSourceReference lhs, DataSourceReference rhs)
		{
			// object.Equals handles null on either side before calling the virtual Equals, so two
			// nulls compare equal.
			return object.Equals(lhs, rhs);
		}
		
		public static bool operator !=(DataSourceReference lhs, DataSourceReference rhs)
		{
			return !object.Equals(lhs, rhs);
		}

		/// <summary>
		/// Is used to create a copy of this data source reference, with some changes applied.
		/// </summary>
		/// <param name="dataSource">The new data source, or the same as this one if none is provided.</param>
		/// <param name="isPrimary">The new primary status, or the same as this one if none is provided.</param>
		/// <param name="isShownInReportView">The new is-shown-in-report-view status, or the same as this one if none is provided.</param>
		/// <param name="isReportViewOptional">The new is-report-view-optional status, or the same as this one if none is provided.</param>
		/// <param name="drawStyleRoles">The new set of draw style roles, or the same as this one if none is provided.</param>
		/// <returns>The new copy of this data source reference.</returns>
		public DataSourceReference With(DataSourceDescriptor dataSource = null, bool? isPrimary = null, bool? isShownInReportView = null, bool? isReportViewOptional = null, IDictionary<string, string> drawStyleRoles = null)
		{
			return new DataSourceReference(
				dataSource ?? this.DataSource,
				isPrimary ?? this.IsPrimary,
				isShownInReportView ?? this.IsShownInReportView,
				isReportViewOptional ?? this.IsReportViewOptional,
				drawStyleRoles ?? this.DrawStyleRoles,
				IsDynamicallyGenerated);
		}
	}

}
