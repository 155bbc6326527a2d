namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.TickerMetadata
{
    using System;
    using Utilities;

    /// <summary>
    /// Metadata about a ticker.
    /// </summary>
    internal class TickerMetadata : IEquatable<TickerMetadata>
    {
        private readonly String _ticker;
        private readonly String _exchangeCurrencyIsoCode;
        private readonly TimeZoneWrapper _exchangeTimeZone;

        /// <summary>
        /// Generates initial metadata for tickers prior to requesting the metadata.
        /// </summary>
        /// <param name="ticker">Ticker to initialize metadata for.</param>
        /// <returns>Initialized metadata.</returns>
        public static TickerMetadata GenerateInvalidMetadata(String ticker)
        {
            // Placeholder state before any lookup: the currency is NA.Val and the zone is unknown.
            // The fetcher only replaces a field when a source returns a usable value, so whatever
            // is not found stays as this placeholder.
            return new TickerMetadata(
                ticker,
                NA.Val,
                TimeZoneWrapper.UnknownTimeZone);
        }

        /// <summary>
        /// The ticker.
        /// </summary>
        public String Ticker => _ticker;

        /// <summary>
        /// ISO code of the ticker's currency.
        /// </summary>
        public String ExchangeCurrencyIsoCode => _exchangeCurrencyIsoCode;

        /// <summary>
        /// Timezone of the ticker.
        /// </summary>
        public TimeZoneWrapper ExchangeTimeZone => _exchangeTimeZone;

        /// <summary>
        /// All three values are required non-null. The equality and hash code below dereference
        /// them without checks, and With relies on null meaning "keep the current value".
        /// </summary>
        public TickerMetadata(String ticker, String exchangeCurrencyIsoCode, TimeZoneWrapper exchangeTimeZone)
        {
            if (ticker == null)
            {
                throw new ArgumentNullException(nameof(ticker));
            }
            if (exchangeCurrencyIsoCode == null)
            {
                throw new ArgumentNullException(nameof(exchangeCurrencyIsoCode));
            }
            if (exchangeTimeZone == null)
            {
                throw new ArgumentNullException(nameof(exchangeTimeZone));
            }

            _ticker = ticker;
            _exchangeCurrencyIsoCode = exchangeCurrencyIsoCode;
            _exchangeTimeZone = exchangeTimeZone;
        }

        #region GeneratedCode

        /// <inheritdoc />
        public override bool Equals(Object obj)
        {
            if (obj == null)
            {
                return false;
            }

            if (ReferenceEquals(this, obj))
            {
                return true;
            }

            // An exact type match is required, so an instance of a subclass is never equal to a
            // base instance even when the fields match.
            return obj.GetType() == GetType() && Equals((TickerMetadata)obj);
        }

        /// <summary>
        /// Standard .NET equality operator.
        /// </summary>
        /// <param name="other">Object to compare this object with.</param>
        /// <returns>Whether the objects are equal.</returns>
        public Boolean Equals(TickerMetadata other)
        {
            if (other == null)
            {
                return false;
            }
            if (ReferenceEquals(this, other))
            {
                return true;
            }
            // The comparison is ordinal and case-sensitive on ticker and currency, so "usd" and
            // "USD" make different metadata.
            return String.Equals(_ticker, other._ticker)
                && String.Equals(_exchangeCurrencyIsoCode, other._exchangeCurrencyIsoCode)
                && _exchangeTimeZone.Equals(other._exchangeTimeZone);
        }

        /// <inheritdoc />
        public override Int32 GetHashCode()
        {
            unchecked
            {
                // The 397 multiply-and-xor mixes the fields in order, so swapping two fields gives
                // a different hash. Unchecked lets the multiplication wrap instead of throwing on
                // overflow.
                var hashCode = _ticker.GetHashCode();
                hashCode = (hashCode * 397) ^ _exchangeCurrencyIsoCode.GetHashCode();
                hashCode = (hashCode * 397) ^ _exchangeTimeZone.GetHashCode();
                return hashCode;
            }
        }

        /// <summary>
        /// Standard .NET equality operator.
        /// </summary>
        /// <param name="left">Left operand of equality.</param>
        /// <param name="right">Right operand of equality.</param>
        /// <returns>Whether the objects are equal.</returns>
        public static Boolean operator ==(TickerMetadata left, TickerMetadata right)
        {
            // This calls the static Object.Equals, which handles null operands and then dispatches
            // to the override above. Comparing with == inside this class would recurse back into
            // the operator.
            return Equals(left, right);
        }

        /// <summary>
        /// Standard .NET equality operator.
        /// </summary>
        /// <param name="left">Left operand of equality.</param>
        /// <param name="right">Right operand of equality.</param>
        /// <returns>Whether the objects are equal.</returns>
        public static Boolean operator !=(TickerMetadata left, TickerMetadata right)
        {
            return !Equals(left, right);
        }

        #endregion

        /// <summary>
        /// Builds a new TickerMetadata with the new values specified. Resolves
        /// default values.
        /// </summary>
        /// <param name="ticker">New ticker. Null for defaults.</param>
        /// <param name="exchangeCurrencyIsoCode">New ISO code.
        /// Null for defaults.</param>
        /// <param name="exchangeTimeZone">New exchange timezone.
        /// Null for defaults.</param>
        /// <returns>New Ticker based on given parameters.</returns>
        public TickerMetadata With(String ticker = null, String exchangeCurrencyIsoCode = null, TimeZoneWrapper exchangeTimeZone = null)
        {
            // Null means "keep the current value", so this method cannot set a field to null. The
            // result is always a new instance and the receiver is left unchanged.
            return new TickerMetadata(
                ticker ?? Ticker,
                exchangeCurrencyIsoCode ?? ExchangeCurrencyIsoCode,
                exchangeTimeZone ?? ExchangeTimeZone);
        }
    }
}
