/*
 * Describes a custom data item registered under the YC-SpreadDataSource key that carries only an
 * id; opt-in serialization writes CustomType, DataItemDefinitionType and DataItemId. It sets both
 * axis types to Float and requires a ticker. It reports false for FQL, real-time and intraday
 * validity and for fiscal-frequency and all-ticks support. It returns empty FQL and technical
 * definitions and no nested definitions.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource
{
	[CustomDataItemDefinition ("YC-SpreadDataSource")]
	[JsonObject (MemberSerialization.OptIn)]
	public sealed class YieldCurveSpreadDataItemDefinition : IDataItemDefinition
	{
		[JsonProperty ("CustomType")]
		public string CustomType
		{
			get
			{
				return "YC-SpreadDataSource";
			}
		}

		[JsonProperty ("DataItemDefinitionType")]
		[JsonConverter (typeof(EnumTypeDescriptionJsonConverter<DataItemDefinitionType>))]
		public DataItemDefinitionType DefinitionType
		{
			get
			{
				return DataItemDefinitionType.CustomDataItemDefinition;
			}
		}

		[JsonProperty ("DataItemId")]
		public string DataItemId
		{
			get;
			set;
		}

		private readonly DataTypes _dataTypes =
			new DataTypes (DataType.Float, DataType.Float);

		public DataTypes Types
		{
			get
			{
				return _dataTypes;
			}
		}

		public bool NeedsTicker
		{
			get
			{
				return true;
			}
		}

		public bool SupportsFiscalFrequencies
		{
			get
			{
				return false;
			}
		}

		public bool SupportsAllTicksMode
		{
			get
			{
				return false;
			}
		}

		public FqlDataItemDefinitions FqlDataItem
		{
			get
			{
				return FqlDataItemDefinitions.Empty;
			}
		}

		public bool IsFqlValid
		{
			get
			{
				return false;
			}
		}

		public bool IsRealTimeValid
		{
			get
			{
				return false;
			}
		}

		public bool IsIntradayValid
		{
			get
			{
				return false;
			}
		}

		public TechnicalParametersDefinition TechnicalParameters
		{
			get
			{
				return TechnicalParametersDefinition.Empty;
			}
		}

		/// <summary>
		/// The args map is not read; only the id is kept.
		/// </summary>
		internal YieldCurveSpreadDataItemDefinition (string id, IDictionary<string, string> args)
		{
			DataItemId = id;
		}

		/// <summary>
		/// Json.NET uses this private constructor, matching dataItemId to the serialized DataItemId
		/// by name, and it passes an empty argument map.
		/// </summary>
		[JsonConstructor]
		private YieldCurveSpreadDataItemDefinition (string dataItemId) : this (dataItemId, new Dictionary<string, string> ())
		{
		}

		public IEnumerable<DataItemDefinition> GetAllDataItemDefinitions ()
		{
			return Enumerable.Empty<DataItemDefinition> ();
		}

		/// <summary>
		/// Deserializes through Json.NET, which uses the private JsonConstructor above.
		/// </summary>
		private static IDataItemDefinition JsonDeserialize (string serializedRepresentation)
		{
			return JsonConvert.DeserializeObject<YieldCurveSpreadDataItemDefinition> (serializedRepresentation);
		}
	}
}
