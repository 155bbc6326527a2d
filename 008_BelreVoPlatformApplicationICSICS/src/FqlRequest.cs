namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    using System;
    using System.Diagnostics.Contracts;
    using Newtonsoft.Json;

    /// <summary>
    /// Represents an individual FQL request needed for auto-btics data.
    /// Once FqlResponse is set after query, FqlRequests are shared between all  BticsDataContainers
    /// in order to automatically deduplicate the number of queries sent to DB.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn)]
    public class FqlRequest : IEquatable<FqlRequest>
    {
        /// <summary> The ticker that will be operated upon. </summary>
        public string Ticker
        {
            get { return _ticker; }
        }

        /// <summary> The FQL code. </summary>
        public string RequestCode
        {
            get { return _requestCode; }
        }

        /// <summary>
        /// How long the <see cref="FqlResponse"/> for this request is valid for caching.
        /// </summary>
        [JsonProperty("CacheDuration")]
        public TimeSpan CacheDuration { get; set; }

        /// <summary> Rough measure of the cache size of this request</summary>
        public int Size
        {
            get
            {
                // Counts characters of the ticker and the code; e.g. ticker "AB" and code "X(1)"
                // give 6.
                return _ticker.Length + _requestCode.Length;
            }
        }

        [JsonProperty("Ticker")]
        private readonly string _ticker = string.Empty;
        [JsonProperty("Request")]
        private readonly string _requestCode = string.Empty;

        /// <summary>
        /// Both fields are empty and caching is unlimited until Json.NET fills the private fields.
        /// </summary>
        [JsonConstructor]
        public FqlRequest() : this(string.Empty, string.Empty, TimeSpan.MaxValue)
        {
        }

        /// <summary>
        /// Constructor of a FqlRequest. The default for how long FqlRequests are valid is restricted to TimeSpan.MaxValue (lifetime of program).
        /// </summary>
        /// <param name="ticker">The ticker to operate upon.</param>
        /// <param name="fql_code">The FQL request string.</param>
        public FqlRequest(string ticker, string fql_code) : this(ticker, fql_code, TimeSpan.MaxValue)
        {
        }
        /// <summary>
        /// Constructor of the FqlRequest. The configurations for a FqlRequest object are assigned here.
        /// </summary>
        /// <param name="ticker">The ticker to operate upon.</param>
        /// <param name="requestCode">The FQL request string.</param>
        /// <param name="cacheTime">How long after creation you would like the cached value to last.  After expiration, the data will be refetched
        /// from DB next time we need it.  Specify TimeSpan.Zero for data that never should be cached.</param>
        public FqlRequest(string ticker, string requestCode, TimeSpan cacheTime)
        {
            // Null ticker or code is stored as an empty string, so equality and hashing never meet
            // null.
            _ticker = ticker ?? string.Empty;
            _requestCode = requestCode ?? string.Empty;
            CacheDuration = cacheTime;
        }

        /// <summary>
        /// Returns the FqlRequest configurations as a string in the form Ticker: ?, Request code: ? 
        /// </summary>
        /// <returns>String representation of FqlRequest.</returns>
        public override string ToString()
        {
            string output = "Ticker: " + Ticker + ", Request code: " + RequestCode;
            Contract.Ensures(output != null);

            return output;
        }

        public override bool Equals(object obj)
        {
            if (obj == null)
            {
                return false;
            }

            // Any subclass passes this check, so an FqlTimeRequest equals a plain FqlRequest with
            // the same ticker and code.
            if (obj as FqlRequest == null)
            {
                return false;
            }

            return Equals((FqlRequest)obj);
        }

        // This is required to implement IEquatable<T>.
        public bool Equals(FqlRequest request)
        {
            // If parameter is null, return false.
            if (Object.ReferenceEquals(request, null))
            {
                return false;
            }

            // Return true if the fields match.
            return Ticker.Equals(request.Ticker) && RequestCode.Equals(request.RequestCode);
        }
        public static bool operator ==(FqlRequest request1, FqlRequest request2)
        {
            return Object.Equals(request1, request2);
        }

        public static bool operator !=(FqlRequest request1, FqlRequest request2)
        {
            return !Object.Equals(request1, request2);
        }

        public override int GetHashCode()
        {
            // XOR hash: equal ticker and code give the same hash as each other, so ("A","A") and
            // ("B","B") both hash to 0.
            return Ticker.GetHashCode() ^ RequestCode.GetHashCode();
        }
    }

    /// <summary>
    /// Wrapper for the query to get the time sales data (often the time sales time, but could be other dates if someone wants)
    /// <para>Every date in the fql response is assumed to be in the source time zone. The returned data will be converted to UTC.</para>
    /// </summary>
    public class FqlTimeRequest : FqlRequest
    {
        private readonly TimeZoneInfo _sourceTimeZone;

        /// <summary>
        /// Source time zone from the returned Fql results of this request.
        /// </summary>
        public TimeZoneInfo SourceTimeZone
        {
            get { return _sourceTimeZone; }
        }
        /// <summary>
        /// The parameterless form uses the "Eastern Standard Time" zone and an empty ticker and
        /// code.
        /// </summary>
        public FqlTimeRequest() : this(TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time")) { }
        public FqlTimeRequest(TimeZoneInfo sourceTime) { this._sourceTimeZone = sourceTime; }
        public FqlTimeRequest(TimeZoneInfo sourceTime, string ticker, string fql_code)
            : base(ticker, fql_code)
        {
            this._sourceTimeZone = sourceTime;
        }
        public FqlTimeRequest(TimeZoneInfo sourceTime, string ticker, string fql_code, TimeSpan cacheTime)
            : base(ticker, fql_code, cacheTime)
        {
            this._sourceTimeZone = sourceTime;
        }
    }
}
