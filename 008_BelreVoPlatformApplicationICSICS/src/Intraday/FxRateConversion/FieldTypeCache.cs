/*
 * Resolves the FieldType of intraday field names and remembers each answer. The string overload
 * looks a name up once. It asks the FidsInfoServiceWrapper when the name maps to a FIDS value,
 * treats two date-time names as DateTime, and returns Error for anything else. The
 * IntradayFieldInfo overload resolves its real-time and time-sales names through the string
 * overload and then reconciles the two results.
 */
namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.Intraday.FxRateConversion
{
    using System;
    using System.Collections.Concurrent;
    using System.Diagnostics.Contracts;
    using BelreVo.Interop.EvdaRex;

    using ICS_Data_Fetcher.FdfApiWrapper;

    internal class FieldTypeCache
    {
        private readonly FidsInfoServiceWrapper _fdfWrapper;
        /// <summary>
        /// Keyed by field name and holding every result, including Error, so a name that cannot be
        /// resolved is not looked up again.
        /// </summary>
        private readonly ConcurrentDictionary<string, FieldType> _types;

        /// <param name="wrapper">The wrapper.</param>
        public FieldTypeCache(FidsInfoServiceWrapper wrapper)
        {
            Contract.Requires(wrapper != null);

            _fdfWrapper = wrapper;
            _types = new ConcurrentDictionary<string, FieldType>();
        }

        /// <param name="field">The field.</param>
        public FieldType GetFieldType(string field)
        {
            Contract.Requires(!string.IsNullOrEmpty(field));
            Contract.Ensures(Enum.IsDefined(typeof(FieldType), Contract.Result<FieldType>()));

            // Two concurrent callers may both miss and compute the type; TryAdd keeps whichever
            // entry is stored first, and each caller returns the value it computed itself.
            if (!_types.TryGetValue(field, out FieldType type))
            {
                if (FidsInfoServiceWrapper.TryGetFid(field, out FIDS fid))
                {
                    type = _fdfWrapper.GetFieldType(fid);
                }
                else if (field == "LAST_DATE_TIME_1" || field == "LAST_DATE_TSTAMP")
                {
                    type = FieldType.DateTime;
                }
                else
                {
                    // Field Not Available
                    type = FieldType.Error;
                }
                _types.TryAdd(field, type);
            }

            return type;
        }

        /// <param name="fieldInfo">The field information.</param>
        public FieldType GetFieldType(IntradayFieldInfo fieldInfo)
        {
            Contract.Requires(fieldInfo != null);

            // An empty or missing name is not resolved, since the string overload requires a
            // non-empty name.
            FieldType realTimeType = String.IsNullOrEmpty(fieldInfo.RealTimeField) ? FieldType.Error : GetFieldType(fieldInfo.RealTimeField);
            FieldType timeSalesType = String.IsNullOrEmpty(fieldInfo.TimeSalesField) ? FieldType.Error : GetFieldType(fieldInfo.TimeSalesField);

            // If only one name is set, its type wins; with both names empty this returns Error
            // from the time-sales side.
            if (String.IsNullOrEmpty(fieldInfo.RealTimeField))
            {
                return timeSalesType;
            }

            if (String.IsNullOrEmpty(fieldInfo.TimeSalesField))
            {
                return realTimeType;
            }

            // When both names are set, types such as Double and DateTime throw, while two equal
            // types return that shared type.
            if (realTimeType != timeSalesType)
            {
                throw new InvalidOperationException("The types of real time field and time sales types do not match each other.");
            }

            return timeSalesType;
        }
    }
}
