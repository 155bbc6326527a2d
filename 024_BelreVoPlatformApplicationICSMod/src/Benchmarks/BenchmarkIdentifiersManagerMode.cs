/*
 * Declares two enums and four event-handler delegates, each delegate taking a sender and its own
 * event-args type; the file holds no logic, so each value's meaning comes from the code that
 * raises and reads these types.
 */
using BelreVo.Platform.Application.ICS.General.Benchmarks;
using static BelreVo.Platform.Application.ICS.Model.Attributes;
using log4net;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Attribute;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model.Benchmarks
{
    public enum BenchmarkIdentifiersManagerMode
    {
        /// <summary>
        /// As the first member, ActiveAgnostic is the default value of an uninitialized field of
        /// this type.
        /// </summary>
        ActiveAgnostic,
        SingleActive
    }

    /// <summary>
    /// These delegates follow the standard sender-plus-args event pattern.
    /// </summary>
    public delegate void TickersChangedEventHandler(object sender, TickersChangedEventArgs e);

    public delegate void RelativeIdentifierChangedEventHandler(object sender, RelativeIdentifierChangedEventArgs e);

    public delegate void RelativeBenchmarkChangedEventHandler(object sender, RelativeBenchmarkChangedEventArgs e);

    public delegate void BenchmarkSelectionsChangedEventHandler(object sender, BenchmarkSelectionsChangedEventArgs e);

    public enum TickersChangedRemovalType
    {
        /// <summary>
        /// None is the first member, so it is this enum's default value.
        /// </summary>
        None,
        TickerDeletion,
        TickerRemoval
    }
}
