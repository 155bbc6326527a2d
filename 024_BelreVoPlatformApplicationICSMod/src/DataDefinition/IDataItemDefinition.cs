using System.Collections.Concurrent;
using System.Collections.Generic;
using log4net;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model.DataDefinition
{
    /// <summary>
    /// MemberSerialization.OptIn means Json.NET writes only members marked for serialization on the
    /// implementing types.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public interface IDataItemDefinition
    {
        DataItemDefinitionType DefinitionType { get; }

        TechnicalParametersDefinition TechnicalParameters { get; }

        string DataItemId { get; }

        DataTypes Types { get; }

        /// <summary>
        /// Defines whether the data item returned by the definition requires a custom ticker (revenue for example) to create its data, or if it will always use the global ticker.
        /// </summary>
        bool NeedsTicker { get; }

        /// <summary>
        /// Defines whether the data item returned by the definition supports the fiscal frequencies like LD, LDF and LKD.
        /// </summary>
        bool SupportsFiscalFrequencies { get;  }

        /// <summary>
        /// Defines whether or not the data item supports overridden frequencies travelling with the chart. Overwriting the chart Frequency does not override the series frequency, but pass the series it's value
        /// to override the series internally. If the series overrides the frequency, this should return false.
        /// </summary>
        bool SupportsAllTicksMode { get;  }

        FqlDataItemDefinitions FqlDataItem { get; }

        bool IsFqlValid { get; }

        bool IsRealTimeValid { get;  }

        bool IsIntradayValid { get; }

        /// <summary>
        /// Returns every definition this item is built from, which lets callers walk composite
        /// definitions.
        /// </summary>
        IEnumerable<DataItemDefinition> GetAllDataItemDefinitions();
    }
}
