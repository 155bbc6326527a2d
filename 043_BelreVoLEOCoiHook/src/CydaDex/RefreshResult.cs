/*
 * Collects the refresh outcome of each table during one refresh operation and writes it out as
 * usage logs. AddTableMetrics wraps each processed table in a metrics object chosen by its formula
 * type, CydaDex or AlvatecReport. SetTableResult later finds that wrapper by table instance and
 * records the outcome, so a table must be added before its result is set. SendRefreshUsageLog
 * writes one usage event per table, then one summary event whose counts are worked out from the
 * list each time they are read. Failures while building metrics or logging are written to the
 * error log, not thrown.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.LEO.CoiHook.UsageLogUtilities;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    /// <summary>
    /// With opt-in serialization only JsonProperty members are written, so the table list and each
    /// metrics object's Table reference are left out.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class RefreshResult
    {
        public enum TableRefreshResult
        {
            Unknown,
            Succeeded,
            Failed,
            Canceled
        }

        [JsonObject(MemberSerialization.OptIn)]
        private class TableMetrics
        {
            /// <summary>
            /// Null-propagation means a missing table or formula gives a null tag rather than an
            /// exception.
            /// </summary>
            [JsonProperty("tag")]
            public string Tag => Table?.Formula?.Tag;

            public TableRefreshResult RefreshResult { get; set; }

            public IProcessedTable Table { get; private set; }

            /// <summary>
            /// The base class leaves this null; each subclass overrides it with its own event name.
            /// </summary>
            public virtual string EventName { get; }

            public TableMetrics(IProcessedTable table)
            {
                Table = table;
            }
        }

        [JsonObject(MemberSerialization.OptIn)]
        private class CydaDexMetrics : TableMetrics
        {
            [JsonProperty("identifierCount")]
            private readonly int _identifierCount;
            [JsonProperty("dataItemCount")]
            private readonly int _dataItemCount;
            [JsonProperty("inputWithArgument")]
            [JsonConverter(typeof(StringEnumConverter))]
            private readonly InputArgumentType _inputWithArguments;

            public CydaDexMetrics(ProcessedCydaDex processedTable)
                : base(processedTable)
            {
                // A Range input counts its items and any other input type counts as one. For
                // example, identifiers from a 12-cell range give 12, and a single identifier gives
                // 1.
                _identifierCount = processedTable.Formula.Identifiers.Type == DynamicInput.InputType.Range
                    ? processedTable.IdentifiersInputData.Count()
                    : 1;
                _dataItemCount = processedTable.Formula.DataItems.Type == DynamicInput.InputType.Range
                    ? processedTable.DataItemsInputData.Count()
                    : 1;
                _inputWithArguments = GetInputWithArgument(processedTable);
            }

            public override string EventName => PerTableEventName;

            private InputArgumentType GetInputWithArgument(ProcessedCydaDex processedTable)
            {
                if (processedTable.InputOptions.Count == 0)
                    return InputArgumentType.NoArgumentsFound;

                // Options that lie on the axis other than the identifiers' axis are reported as
                // attached to data items.
                return processedTable.OptionsAxis != processedTable.IdentifiersAxis
                    ? InputArgumentType.DataItems
                    : InputArgumentType.Identifier;
            }
        }

        private enum InputArgumentType
        {
            NoArgumentsFound,
            Identifier,
            DataItems
        }

        [JsonObject(MemberSerialization.OptIn)]
        private class AlvatecReportMetrics : TableMetrics
        {
            [JsonProperty("service")]
            private readonly string _service;
            [JsonProperty("parameters")]
            private readonly string _parameters;

            public AlvatecReportMetrics(ProcessedRefreshableReport processedTable)
                : base(processedTable)
            {
                // A formula that is not a AlvatecReportFormula gives null here, and the next line
                // throws; AddTableMetrics catches and logs that.
                var formula = processedTable.Formula as AlvatecReportFormula;
                _parameters = formula.ReportParameters;
                _service = formula.ReportServiceName;
            }

            public override string EventName => PerReportEventName;
        }

        private const string RefreshMetricEventName = "Leo.CydaDexRefreshMetric";
        private const string PerTableEventName = "Leo.CydaDexMetric";
        private const string PerReportEventName = "Leo.AlvatecReportMetric";

        private List<TableMetrics> _tablesRefreshed;

        [JsonProperty("operationId")]
        private string _operationId;
        /// <summary>
        /// Every CydaDex table that did not succeed counts as failed, including Canceled and
        /// Unknown. Example: 5 tables with 3 Succeeded, 1 Failed and 1 Unknown give 3 refreshed, 2
        /// failed and 5 found.
        /// </summary>
        [JsonProperty("refreshedTablesCount")]
        private int _refreshedTablesCount => CydaDexs.Where(t => t.RefreshResult == TableRefreshResult.Succeeded).Count();
        [JsonProperty("failedTablesCount")]
        private int _failedTablesCount => _totalTablesFound - _refreshedTablesCount;
        [JsonProperty("totalTablesFound")]
        private int _totalTablesFound => CydaDexs.Count();

        /// <summary>
        /// ToList makes a new filtered copy on every read, so each count reflects the list at the
        /// moment it is read.
        /// </summary>
        private IEnumerable<TableMetrics> CydaDexs => _tablesRefreshed.Where(t => t.Table.Formula.Type == TableFormulaType.CydaDex).ToList();

        [JsonProperty("totalReportsRefreshed")]
        private int _refreshedAlvatecReportsCount => _reportsSucceeded + _reportsCanceled + _reportsFailed;
        [JsonProperty("reportsSucceeded")]
        private int _reportsSucceeded => AlvatecReports.Where(t => t.RefreshResult == TableRefreshResult.Succeeded).Count();
        [JsonProperty("reportsFailed")]
        private int _reportsFailed => AlvatecReports.Where(t => t.RefreshResult == TableRefreshResult.Failed).Count();
        [JsonProperty("reportsCanceled")]
        private int _reportsCanceled => AlvatecReports.Where(t => t.RefreshResult == TableRefreshResult.Canceled).Count();
        [JsonProperty("totalReportsFound")]
        private int _totalReportsFound => AlvatecReports.Count();

        private IEnumerable<TableMetrics> AlvatecReports => _tablesRefreshed.Where(t => t.Table.Formula.Type == TableFormulaType.AlvatecReport).ToList();

        public RefreshResult(string operationId)
        {
            _operationId = operationId;
            _tablesRefreshed = new List<TableMetrics>();
        }

        public void AddTableMetrics(IProcessedTable processedTable)
        {
            try
            {
                // If building the metrics throws, for an unknown type or a failed cast, the error
                // is logged and the table is not added; a later SetTableResult for that table then
                // logs that it cannot be found.
                _tablesRefreshed.Add(NewTableMetrics(processedTable));
            }
            catch (Exception ex)
            {
                Log.Error(ex);
            }
        }

        private TableMetrics NewTableMetrics(IProcessedTable processedTable)
        {
            if (processedTable.Formula.Type == TableFormulaType.CydaDex)
            {
                // An as-cast to the wrong class gives null, and the metrics constructor then
                // throws on the first member access; AddTableMetrics catches that.
                return new CydaDexMetrics(processedTable as ProcessedCydaDex);
            }
            else if (processedTable.Formula.Type == TableFormulaType.AlvatecReport)
            {
                return new AlvatecReportMetrics(processedTable as ProcessedRefreshableReport);
            }
            throw new Exception($"Unrecognized formula type: {processedTable.Formula.Type}");
        }

        public void SendRefreshUsageLog()
        {
            try
            {
                // Per-table events are sent first and the summary last. An exception on any table
                // skips the remaining tables and the summary.
                foreach (var table in _tablesRefreshed)
                {
                    Log.Usage(table.EventName, Formatter.GenerateParameters(table));
                }

                Log.Usage(RefreshMetricEventName, Formatter.GenerateParameters(this));
            }
            catch (Exception ex)
            {
                Log.Error("Failed to send usage log", ex);
            }
        }

        public void SetTableResult(IProcessedTable table, TableRefreshResult result, Exception ex = null)
        {
            // Tables are matched by reference to the same instance passed to AddTableMetrics; if
            // one was added twice, only the first entry is updated.
            var refreshResultToUpdate = _tablesRefreshed.Where(t => t.Table == table).FirstOrDefault();
            if (refreshResultToUpdate == null)
            {
                Log.Error($"Could not find table with tag {table?.Formula?.Tag ?? "null"}; result will not be logged");
                return;
            }
            // Entries hold Unknown, the enum's default, until this sets them.
            refreshResultToUpdate.RefreshResult = result;
        }
    }
}
