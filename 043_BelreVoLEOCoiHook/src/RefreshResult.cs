/*
 * Collects the timings and outcome of one refresh and sends them as a single usage-log event.
 * Callers supply values through AddTiming and the Set methods. SendRefreshUsageLog then derives
 * the all-passes sum, the relative percentages and _nonEqualsAlvatecRefreshTime, and serializes
 * the object. Only members marked JsonProperty are written, because serialization is opt-in.
 */
using System;
using System.Collections.Generic;
using BelreVo.Utilities.Atlas;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;

namespace BelreVo.LEO.CoiHook
{
    [JsonObject(MemberSerialization.OptIn)]
    public class RefreshResult
    {
        /// <summary>
        /// The first name is passed to Log.Usage; the second is placed inside the payload under
        /// usageEvent.
        /// </summary>
        public const string RefreshMetricEventName = "Leo.RefreshMetric";
        public const string ResultLogEventName = "Leo.RefreshResult";

        /// <summary>
        /// Keys for the timing dictionaries. totalTime is the reference for relative percentages
        /// and must be present for them to be computed; "pass" is a prefix that
        /// GetRetrievePassMetricName completes.
        /// </summary>
        public const string TotalTimePropName = "totalTime";
        public const string LoadActiveCachePropName = "loadActiveCache";
        public const string InitConnectionPropName = "initConnection";
        public const string OptionsAndCachePropName = "refreshOptionsAndCache";
        public const string FindFormulaPropName = "findFormula";
        public const string SaveFilterPropName = "saveFilter";
        public const string RestoreFilterPropName = "restoreFilter";
        public const string ResizeArrayPropName = "resizeArray";
        public const string QueuePassPropName = "queuePass";
        public const string RetrievePassPropName = "pass";
        public const string AllPassesPropName = "allPasses";
        public const string ResolveDependentPropName = "resolveDependent";
        public const string AuditLinkAndCachePropName = "auditLinkAndCache";

        [JsonProperty("actionId")]
        private readonly string _actionId;

        [JsonProperty("operationId")]
        private readonly string _operationId;

        [JsonProperty("workbookId")]
        private readonly string _workbookId;

        /// <summary>
        /// Absolute timings keyed by the names above. The relative table holds each of them, except
        /// totalTime, as a percentage of totalTime.
        /// </summary>
        [JsonProperty("equalsAlvatecAbsoluteTiming")]
        private Dictionary<string, double> _absoluteTiming;

        [JsonProperty("equalsAlvatecRelativeTiming")]
        private Dictionary<string, double> _relativeTiming;

        [JsonProperty("nonEqualsAlvatecRefreshTime")]
        private double _nonEqualsAlvatecRefreshTime;

        [JsonProperty("harmonizedRefreshTime")]
        private double _harmonizedRefreshTime;

        [JsonProperty("refreshScope")]
        private readonly string _scope;

        [JsonProperty("worksheetCount")]
        private readonly int _worksheetCount;

        [JsonProperty("calculationMode")]
        private readonly string _calculationMode;

        [JsonProperty("searchOrder")]
        private readonly string _searchOrder;

        [JsonProperty("formulas")]
        public int FormulasCount;

        /// <summary>
        /// Written as the enum member's name, not its number.
        /// </summary>
        [JsonProperty("refreshStatus"), JsonConverter(typeof(StringEnumConverter))]
        private RefreshStatus _refreshStatus;

        [JsonProperty("passes")]
        private int _passes;

        [JsonProperty("filtersSaved")]
        public int FiltersSaved;

        [JsonIgnore] private readonly bool _isHarmonizedRefresh;
        /// <summary>
        /// Kept out of the JSON; pass timings appear only through their sum under allPasses.
        /// </summary>
        [JsonIgnore] private Dictionary<string, double> _passTimings;

        public RefreshResult(string actionID, string workbookId, string scope, string calculationMode, string searchOrder, int worksheetCount, bool isHarmonizedRefresh, string operationId)
        {
            _actionId = actionID;
            _operationId = operationId;
            _workbookId = workbookId;
            _scope = scope;
            // Status starts as failed, so a result that is never updated reports failure.
            _refreshStatus = RefreshStatus.failed;
            _worksheetCount = worksheetCount;
            _calculationMode = calculationMode;
            _searchOrder = searchOrder;
            _absoluteTiming = new Dictionary<string, double>();
            _relativeTiming = new Dictionary<string, double>();
            _passTimings = new Dictionary<string, double>();
            _isHarmonizedRefresh = isHarmonizedRefresh;
        }

        /// <summary>
        /// Adds up every pass timing into allPasses, once only; a second call keeps the first sum.
        /// Example: pass1 = 2.0 and pass2 = 3.5 give allPasses = 5.5.
        /// </summary>
        private void CalculateAllPassesTime()
        {
            if (_absoluteTiming.ContainsKey(AllPassesPropName)) {
                BelreVo.Utilities.Atlas.Log.Debug("Timing for all passes already exists");
                return;
            }
            double time = 0;
            foreach (KeyValuePair<string, double> keyValuePair in _passTimings) {
                time += keyValuePair.Value;
            }
            _absoluteTiming.Add(AllPassesPropName, time);
        }
        
        /// <summary>
        /// Without totalTime nothing is computed, not even allPasses. Otherwise every other
        /// absolute entry becomes a percentage of totalTime rounded to two decimals: totalTime 8
        /// and findFormula 2 give 25.
        /// </summary>
        private void CalculateRelativeTiming()
        {
            if (!_absoluteTiming.ContainsKey(TotalTimePropName))
            {
                Log.Debug("Absolute Timing measurements does not contain =ALVATEC Refresh's total time");
                return;
            }
            CalculateAllPassesTime();
            var referenceTime = _absoluteTiming[TotalTimePropName];
            foreach (var kvp in _absoluteTiming)
            {
                if (kvp.Key != TotalTimePropName)
                {
                    _relativeTiming.Add(kvp.Key, Math.Round(kvp.Value / referenceTime * 100, 2));
                }
            }
        }

        /// <summary>
        /// isPass sends the value to the pass table or to the absolute table. If the key is already
        /// in its table, the first value is kept and the duplicate is logged as an error.
        /// </summary>
        public void AddTiming(string metricFieldName, double timing, bool isPass)
        {
            if (isPass && !_passTimings.ContainsKey(metricFieldName))
            {
                _passTimings.Add(metricFieldName, timing);
                return;
            }
            if (!isPass && !_absoluteTiming.ContainsKey(metricFieldName))
            {
                _absoluteTiming.Add(metricFieldName, timing);
                return;
            }
            
            Log.Error($"Cannot add timing for {metricFieldName}; the key already exists.");
        }

        public void SetRefreshStatus(RefreshStatus status)
        {
            _refreshStatus = status;
        }

        public void SetHarmonizedRefreshTime(double time)
        {
            _harmonizedRefreshTime = time;
        }
        
        public void SetPasses(int passes)
        {
            _passes = passes;
        }

        /// <summary>
        /// A passLevel of 2 gives "pass2".
        /// </summary>
        public static string GetRetrievePassMetricName(int passLevel)
        {
            return $"{RetrievePassPropName}{passLevel}";
        }

        /// <summary>
        /// Failures, including any raised while building the payload, are logged rather than
        /// thrown.
        /// </summary>
        public void SendRefreshUsageLog()
        {
            try
            {
                Log.Usage(RefreshMetricEventName, GenerateRefreshResultParams());
            }
            catch (Exception exception)
            {
                Log.Error("Failed to send usage log", exception);
            }
        }

        private Dictionary<string, string> GenerateRefreshResultParams()
        {
            CalculateRelativeTiming();
            // For a harmonized refresh this is the harmonized time minus totalTime: 12.0 and 9.5
            // give 2.5. Otherwise it is 0. If totalTime is missing, the indexer throws and
            // SendRefreshUsageLog logs the failure.
            _nonEqualsAlvatecRefreshTime = _isHarmonizedRefresh ? _harmonizedRefreshTime - _absoluteTiming[TotalTimePropName] : 0;
            return new Dictionary<string, string>
            {
                { "usageEvent", ResultLogEventName },
                { "leo", "@JSON:" + JsonConvert.SerializeObject(this) }
            };
        }

        /// <summary>
        /// failed is 0, so it is also the default value of the field.
        /// </summary>
        public enum RefreshStatus
        {
            failed = 0,
            succeeded,
            userCanceled,
            noFormulasFound
        }
    }
}
