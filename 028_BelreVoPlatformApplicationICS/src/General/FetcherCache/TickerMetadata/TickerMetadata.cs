/*
 * Describes one ticker as an immutable value: company name, currency, CUSIP, whether pence matter,
 * real-time FX conversion support, and exchange currency. The constructor rejects null strings and
 * computes, once, a 32-bit FNV hash over all seven fields, which GetHashCode returns, so instances
 * are cheap to use as dictionary keys. Equality compares every field, and With produces modified
 * copies through the same validating constructor.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Text;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.General.FetcherCache.TickerMetadata
{
    [Serializable]
    public class TickerMetadata : IEquatable<TickerMetadata>
    {
        private readonly String _ticker, _companyName, _currencyISO;
        private readonly Boolean _caresAboutPence;
        private readonly String _cusip;
        private readonly FxConversionType _supportsRtFxConversion;
        private readonly Int32 _hashCode;
        private readonly String _rtExchangeCurrencyIsoCode;

        public TickerMetadata(String ticker, String companyName, Boolean caresAboutPence, String currencyISO, String cusip, FxConversionType supportsRtFxConversion, String  rtExchangeCurrencyIsoCode)
        {
            // This throws without naming the null parameter; the enum and Boolean parameters need
            // no check.
            if (ticker == null || companyName == null || currencyISO == null || cusip == null || rtExchangeCurrencyIsoCode == null) throw new ArgumentNullException();
            _ticker = ticker;
            _companyName = companyName;
            _caresAboutPence = caresAboutPence;
            _currencyISO = currencyISO;
            _cusip = cusip;
            _supportsRtFxConversion = supportsRtFxConversion;
            _rtExchangeCurrencyIsoCode = rtExchangeCurrencyIsoCode;

            var fnvMessageDigest = new FnvMessageDigest();
            // The fields are joined with no separator, so ticker "AB" with company "C" hashes the
            // same as "A" with "BC". That only causes collisions, since Equals still compares each
            // field separately, and equal instances always produce identical strings and hashes.
            fnvMessageDigest.DoFinal(Encoding.UTF8.GetBytes(_ticker + _companyName + _caresAboutPence.ToString() + currencyISO + _cusip + _supportsRtFxConversion.ToString() + _rtExchangeCurrencyIsoCode));
            // BitConverter reads the first four digest bytes in the machine's byte order.
            _hashCode = BitConverter.ToInt32(fnvMessageDigest.Get32BitHash(), 0);
        }

        [SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")]
        public TickerMetadata() : this(string.Empty, string.Empty, false, NA.Val, NA.Val, FxConversionType.SupportsConversion, string.Empty) { }

        public Boolean CaresAboutPence { get { return _caresAboutPence; } }
        public String CurrencyISO { get { return _currencyISO; } }
        public String Ticker { get { return _ticker; } }
        public String CompanyName { get { return _companyName; } }
        public String CUSIP { get { return _cusip; } }
        public String RtExchangeCurrencyIsoCode { get { return _rtExchangeCurrencyIsoCode; } }
        public FxConversionType SupportsRtFxConversion { get { return _supportsRtFxConversion; } }

        public override Boolean Equals(Object obj)
        {
            if(ReferenceEquals(null, obj)) return false;
            if(ReferenceEquals(this, obj)) return true;
            // Requires the exact runtime type, so a subclass instance never equals a
            // TickerMetadata, even with identical fields.
            return obj.GetType() == typeof(TickerMetadata) && Equals((TickerMetadata)obj);
        }

        public Boolean Equals(TickerMetadata other)
        {
            if(ReferenceEquals(null, other)) return false;
            if(ReferenceEquals(this, other)) return true;
            // The Boolean and enum fields are boxed for the static object.Equals; strings compare
            // ordinally and case-sensitively.
            return Equals(other._ticker, _ticker) &&
                Equals(other._companyName, _companyName) &&
                Equals(other._caresAboutPence, _caresAboutPence) &&
                Equals(other._currencyISO, _currencyISO) &&
                Equals(other._supportsRtFxConversion, _supportsRtFxConversion) &&
                Equals(other._rtExchangeCurrencyIsoCode, _rtExchangeCurrencyIsoCode) &&
                Equals(other._cusip, _cusip);
        }

        public override Int32 GetHashCode()
        {
            return _hashCode;
        }

        public TickerMetadata With(String ticker = null, String companyName = null, Boolean? caresAboutPence = null, String currencyISO = null, String cusip = null, FxConversionType? supportsRtFxConversion = null, String rtExchangeCurrencyIsoCode = null)
        {
            return new TickerMetadata(ticker ?? _ticker, companyName ?? _companyName,
                caresAboutPence ?? _caresAboutPence, currencyISO ?? _currencyISO, cusip ?? _cusip,
                supportsRtFxConversion ?? _supportsRtFxConversion, rtExchangeCurrencyIsoCode ?? _rtExchangeCurrencyIsoCode);
        }
    }
}
