using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using BelreVo.Interop.EvdaRex;
using Newtonsoft.Json.Linq;

namespace RtdServer
{
    /// <summary>
    /// The FDSLIVE formulas the server knows (the field map: each formula's kind of topic, its
    /// Datafeed field and its FQL), the code tables of the mapping topics, and the server's fixed
    /// values. The online codes (DynamicCodes) add to and override the field map at ServerStart.
    /// </summary>
    public static class Constants
    {
        public enum ConnectionStatus
        {
            Inactive,
            NoResponseYet,
            Connected,
            Disconnected
        }

        /// <summary>The formats of a formatted date (the formula's date-format parameter).</summary>
        public enum DateFormat
        {
            DATE,
            DATEN,
            DATEI,
            DATEJ,
            DAY
        }

        /// <summary>The kind of topic a formula makes.</summary>
        public enum FieldDataType
        {
            String,
            Integer,
            Decimal,
            Price,
            Change,
            Date,
            FormattedDate,
            Time,
            Mapping,
            Hybrid,
            SimpleFql,
            DoubleFql
        }

        /// <summary>
        /// A formula of the field map: whether it takes parameters, its kind of topic, its
        /// Datafeed field (none for a formula answered by FQL alone), its FQL and the FQL that
        /// answers when the Datafeed cannot.
        /// </summary>
        public class FieldMapElement
        {
            public FieldMapElement(bool hasExtraParams, FieldDataType dataType, int? dataFeedId, string fqlQuery, string backupFqlQuery)
            {
                HasExtraParams = hasExtraParams;
                DataType = dataType;
                DataFeedId = dataFeedId;
                FqlQuery = fqlQuery;
                BackupFqlQuery = backupFqlQuery;
            }

            public bool HasExtraParams { get; private set; }
            public FieldDataType DataType { get; private set; }
            public int? DataFeedId { get; private set; }
            public string FqlQuery { get; private set; }
            public string BackupFqlQuery { get; private set; }
        }

        /// <summary>
        /// An element from the online codes' attributes: extraArgs true or false, the type's name,
        /// the Datafeed field's number (or none) and the FQL. A bad value throws.
        /// </summary>
        public static FieldMapElement CreateFieldMapElement(string extraArgs, string fieldDataType, string dataFeedId, string fql, string backupFql)
        {
            return new FieldMapElement(
                bool.Parse(extraArgs),
                (FieldDataType)Enum.Parse(typeof(FieldDataType), fieldDataType, true),
                string.IsNullOrEmpty(dataFeedId) ? (int?)null : int.Parse(dataFeedId),
                string.IsNullOrEmpty(fql) ? null : fql,
                string.IsNullOrEmpty(backupFql) ? null : backupFql);
        }

        private static FieldMapElement Feed(FieldDataType type, FIDS field, bool hasExtraParams = false, string fql = null) =>
            new FieldMapElement(hasExtraParams, type, (int)field, fql, null);

        public static readonly Dictionary<string, FieldMapElement> FieldMap = new Dictionary<string, FieldMapElement>
        {
            { "RTP_PRICE", Feed(FieldDataType.Price, FIDS.LAST_1, true) },
            { "P", Feed(FieldDataType.Price, FIDS.LAST_1, true) },
            { "RTP_PRICE_LOCAL", Feed(FieldDataType.Price, FIDS.LAST_1, true) },
            { "RTP_PRICE_CLOSE", Feed(FieldDataType.Price, FIDS.LAST_1, true, "P_PRICE(0,$CURR$)") },
            { "RTP_PRICE_OPEN", Feed(FieldDataType.Price, FIDS.OPEN_1, true) },
            { "RTP_PRICE_HIGH", Feed(FieldDataType.Price, FIDS.HIGH_1, true) },
            { "RTP_PRICE_LOW", Feed(FieldDataType.Price, FIDS.LOW_1, true) },
            { "RTP_PRICE_MID", Feed(FieldDataType.Price, FIDS.MID_1, true) },
            { "RTP_BID", Feed(FieldDataType.Price, FIDS.BID_1, true) },
            { "RTP_ASK", Feed(FieldDataType.Price, FIDS.ASK_1, true) },
            { "RTP_VOLUME", Feed(FieldDataType.Integer, FIDS.CUM_VOL) },
            { "RTP_VOLUME_TRADED", Feed(FieldDataType.Integer, FIDS.LAST_VOL_1) },
            { "RTP_VWAP", Feed(FieldDataType.Decimal, FIDS.VWAP) },
            { "RTP_SYMBOL", Feed(FieldDataType.String, FIDS.SYMBOL) },
            { "RTP_TRADE_CONDITION", Feed(FieldDataType.String, FIDS.LAST_COND_1) },
            { "RTP_SHORT_SALE_INDICATOR", Feed(FieldDataType.String, FIDS.SHORT_SALE_INDICATOR) },
            { "RTP_SET_NA", new FieldMapElement(true, FieldDataType.String, null, null, null) },
            { "RTP_DATE_LOCAL", Feed(FieldDataType.Date, FIDS.LAST_DATE_1) },
            { "RTP_TIME", Feed(FieldDataType.Time, FIDS.LAST_TIME_1) },
            { "RTP_TIME_LOCAL", Feed(FieldDataType.Time, FIDS.LAST_TIME_1) },
            { "RTP_TIME_MY_ZONE", Feed(FieldDataType.Time, FIDS.LAST_TIME_1) },
            { "RTP_EXCH_BID", Feed(FieldDataType.Mapping, FIDS.BID_EXCH) },
            { "RTP_EXCH_ASK", Feed(FieldDataType.Mapping, FIDS.ASK_EXCH) },
            { "RTP_TICK", Feed(FieldDataType.Mapping, FIDS.LAST_TICK_1) },
            { "RTP_QUOTE_CONDITION", Feed(FieldDataType.Mapping, FIDS.QUOTE_COND) },
        };

        /// <summary>The date field that goes with a time formula's time field.</summary>
        public static readonly Dictionary<string, FIDS> TimeFormulaDateFieldMap = new Dictionary<string, FIDS>
        {
            { "RTP_TIME", FIDS.LAST_DATE_1 },
            { "RTP_TIME_LOCAL", FIDS.LAST_DATE_1 },
            { "RTP_TIME_MY_ZONE", FIDS.LAST_DATE_1 },
        };

        /// <summary>The security types whose prices are in no currency (none known here).</summary>
        public static readonly HashSet<int> NoCurrencyConversionSet = new HashSet<int>();

        /// <summary>The text of a cell whose value is not available; RTP_SET_NA changes it.</summary>
        public static string NaValue = "#N/A";

        public static readonly TimeSpan FqlFetchInterval = TimeSpan.FromMinutes(1);

        /// <summary>The Datafeed's times: hours and minutes, maybe seconds, then tenths or thousandths ("0100.0").</summary>
        public static readonly string[] DatafeedTimeFormats = { @"hhmm\.f", @"hhmmss\.f", @"hhmmss\.fff", @"hhmm", @"hhmmss" };

        /// <summary>The workstation password of the Datafeed connection: none, the session's sign-in is used.</summary>
        public const string WorkstationPasswd = "";

        /// <summary>The NA values of FQL results, as FqlUtility decodes them.</summary>
        public static class FqlUtility
        {
            public const int IntNA = int.MinValue;
            public const string StringNA = "@NA";
            public const float FloatNA = float.NaN;
            public const double DoubleNA = double.NaN;
        }

        public static readonly Lazy<ReadOnlyDictionary<string, object>> UsExchCodeToNameMap = CodeMap("UsExchCodeToName");
        public static readonly Lazy<ReadOnlyDictionary<string, object>> SecurityStatusMap = CodeMap("SecurityStatus");
        public static readonly Lazy<ReadOnlyDictionary<string, object>> FinancialStatusMap = CodeMap("FinancialStatus");
        public static readonly Lazy<ReadOnlyDictionary<string, object>> FetchTypeMap = CodeMap("FetchType");
        public static readonly Lazy<ReadOnlyDictionary<string, object>> ExDateStatusMap = CodeMap("ExDateStatus");
        public static readonly Lazy<ReadOnlyDictionary<string, object>> UncrossingCondMap = CodeMap("UncrossingCond");
        public static readonly Lazy<ReadOnlyDictionary<string, object>> QuoteCondMap = CodeMap("QuoteCond");
        public static readonly Lazy<ReadOnlyDictionary<string, object>> TickConditionMap = CodeMap("TickCondition");
        public static readonly Lazy<ReadOnlyDictionary<string, object>> TradeConditionMap = CodeMap("TradeCondition");

        /// <summary>A code table of CodeMaps.json beside the server: each code and its text.</summary>
        private static Lazy<ReadOnlyDictionary<string, object>> CodeMap(string name)
        {
            return new Lazy<ReadOnlyDictionary<string, object>>(() =>
            {
                var file = Path.Combine(Path.GetDirectoryName(typeof(Constants).Assembly.Location), "CodeMaps.json");
                var table = (JObject)JObject.Parse(File.ReadAllText(file))[name];
                return new ReadOnlyDictionary<string, object>(
                    table?.Properties().ToDictionary(p => p.Name, p => (object)(string)p.Value) ?? new Dictionary<string, object>());
            });
        }
    }
}
