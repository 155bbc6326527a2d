/*
 * Holds a market-hours reply read with Json.NET. The opt-in attribute maps each listed JSON key
 * onto a private field, and the public properties expose those fields. Every string getter returns
 * an empty string when its key was absent or null, so readers never see null. Setters are
 * internal.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.TimeSales
{
    using Newtonsoft.Json;

    using BelreVo.Platform.Application.ICS.Utilities;

    /// <summary>
    /// Only members tagged JsonProperty are serialized, so the public properties are not written a
    /// second time under their own names.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class MarketHoursResponse
    {
        /// <summary>
        /// An absent "Error" key leaves the default 0.
        /// </summary>
        [JsonProperty("Error")]
        private int _error;

        [JsonProperty("market_open")]
        private string _marketOpen;

        [JsonProperty("market_close")]
        private string _marketClose;

        [JsonProperty("premarket_open")]
        private string _preMarketOpen;

        [JsonProperty("postmarket_close")]
        private string _postMarketClose;

        [JsonProperty("break_start")]
        private string _breakStart;

        [JsonProperty("break_stop")]
        private string _breakStop;

        public int Error
        {
            get { return _error; }
            internal set { _error = value; }
        }

        public string MarketOpen
        {
            get { return _marketOpen ?? string.Empty; }
            internal set { _marketOpen = value; }
        }

        public string MarketClose
        {
            get { return _marketClose ?? string.Empty; }
            internal set { _marketClose = value; }
        }

        public string PreMarketOpen
        {
            get { return _preMarketOpen ?? string.Empty; }
            internal set { _preMarketOpen = value; }
        }

        public string PostMarketClose
        {
            get { return _postMarketClose ?? string.Empty; }
            internal set { _postMarketClose = value; }
        }

        public string BreakStart
        {
            get { return _breakStart ?? string.Empty; }
            internal set { _breakStart = value; }
        }

        public string BreakStop
        {
            get { return _breakStop ?? string.Empty; }
            internal set { _breakStop = value; }
        }
    }
}
