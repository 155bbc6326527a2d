using System;
using System.Diagnostics.Contracts;
using BelreVo.Interop.EvdaRex;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.RealTime;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    /// <summary>
    /// Reads a double price field and scales it by a currency factor taken from the message's
    /// PRICE_CURRENCY field. GBX gives 0.01 and any other currency gives 1.0, so a raw 12345 in GBX
    /// becomes 123.45. Until some message has supplied a currency, the request reports its
    /// additional info as not ready and conversion throws.
    /// </summary>
    class RTPriceFieldRequest : RTFieldRequest<double>
    {
        /// <summary>
        /// Null until a message supplies PRICE_CURRENCY; once set, it keeps its value through later
        /// messages that omit the field.
        /// </summary>
        private double? _factor;

        public RTPriceFieldRequest(FIDS fid, FieldType type)
            : base(fid, type)
        {
        }

        public override void SetExtraInfo(RealTimeMessageAdapter messageAdapter, bool preferOffHourFieldsIfIsOffHourMessage)
        {
            Contract.Requires(messageAdapter != null);

            base.SetExtraInfo(messageAdapter, preferOffHourFieldsIfIsOffHourMessage);

            string priceCurrency;
            if (messageAdapter.TryGetFieldValue(FIDS.PRICE_CURRENCY, out priceCurrency))
            {
                // An exact, case-sensitive comparison; any other string, including an empty one,
                // gives a factor of 1.0.
                if (priceCurrency == "GBX")
                {
                    _factor = 0.01;
                }
                else
                {
                    _factor = 1.0;
                }
            }
        }

        protected override double ConvertResult(double res)
        {
            // Callers should check AllAdditionalInfoReady first, because without a factor there is
            // nothing to scale by.
            if (!AllAdditionalInfoReady)
            {
                throw new InvalidOperationException("FX rate has not been updated yet.");
            }

            var toReturn = NaConvert.Convert<double>(res);
            // NA passes through unscaled, so the factor only applies to real prices.
            if (toReturn != NA.Val)
            {
                toReturn *= _factor.Value;
            }
            return toReturn;
        }

        public override bool AllAdditionalInfoReady
        {
            get { return _factor != null; }
        }
    }
}
