/*
 * Turns fields of incoming real-time messages into queued typed results, with one request object
 * per field id. For each message, the generic request reads its field, falling back to the last
 * saved value when the field is absent. It then swaps in off-hour values or a currency code,
 * treats zero as NA for numeric types, and queues the value until GetResultList converts and
 * drains the queue. The date/time subclass also tracks the latest date, latest time and GMT offset
 * across messages, because a date or a time alone cannot form a timestamp. It converts to UTC only
 * once all three are known. SetExtraInfo should run before SetMessage for the same message, since
 * both classes read state it stores.
 */
#region

using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.EvdaRex;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.FdfApiWrapper;
using BelreVo.Platform.Application.ICS.Utilities;
using AppContracts = System.Diagnostics.Contracts;

#endregion

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher
{
    internal class RTDateTimeFieldRequest : RTFieldRequest<DateTime>
    {
        public bool IsUsingOffHourField => _isUsingOffHourField;

        /// <summary>
        /// Accepts only date or time field types. Both latest values start as the shared NA
        /// instance, so AllAdditionalInfoReady stays false until messages have supplied a date, a
        /// time and a GMT offset.
        /// </summary>
        public RTDateTimeFieldRequest(FIDS fid, FieldType type) : base(fid, type)
        {
            AppContracts.Contract.Requires(type == FieldType.RT_TimeType || type == FieldType.RT_DateType);

            _latestTime = FieldValueInfo.NaValueInfo;
            _latestDate = FieldValueInfo.NaValueInfo;
        }

        public override void SetExtraInfo(RealTime.RealTimeMessageAdapter messageAdapter,
            bool preferOffHourFieldsIfIsOffHourMessage)
        {
            AppContracts.Contract.Requires(messageAdapter != null);

            // The base call stores the off-hour preference. The state below persists across
            // messages, and each piece changes only when the message carries that field.
            base.SetExtraInfo(messageAdapter, preferOffHourFieldsIfIsOffHourMessage);
            if (messageAdapter.TryGetFieldValue(FIDS.GMT_OFFSET, out var gmtOffset))
            {
                // GMT_OFFSET is taken as whole minutes: a value converting to 330 gives an offset
                // of 5 hours 30 minutes.
                _gmtOffset = GmtOffsetFromString(gmtOffset);
            }

            if (messageAdapter.ContainsField(FIDS.LAST_DATE_1))
            {
                _latestDate =
                    ExtractDateOrTimeFieldValueInfoFrom(FIDS.LAST_DATE_1, messageAdapter,
                        preferOffHourFieldsIfIsOffHourMessage);
            }

            if (messageAdapter.ContainsField(FIDS.LAST_TIME_1))
            {
                // The time prefers its off-hour field only when the chosen date came from the
                // off-hour field, so date and time come from the same session.
                _latestTime =
                    ExtractDateOrTimeFieldValueInfoFrom(FIDS.LAST_TIME_1, messageAdapter,
                        _latestDate.IsOffHourValue);
            }

            // Both latest values may be carried over from earlier messages, and off-hour mode
            // needs both of them to be off-hour values.
            _isUsingOffHourField = _latestDate.IsOffHourValue && _latestTime.IsOffHourValue;
        }

        private TimeSpan GmtOffsetFromString(string gmtOffset)
        {
            return new TimeSpan(0, NaConvert.Convert<int>(gmtOffset), 0);
        }

        protected override DateTime TryGetValueFrom(RealTime.RealTimeMessageAdapter messageAdapter)
        {
            AppContracts.Contract.Requires(messageAdapter != null);

            return ExtractDateTimeValueFrom(messageAdapter);
        }

        private DateTime ExtractDateTimeValueFrom(RealTime.RealTimeMessageAdapter rtMessageAdapter)
        {
            AppContracts.Contract.Requires(rtMessageAdapter != null);

            // A date field pairs its date with this message's time, or with the latest time when
            // the message has none. A time field does the reverse with the date, and any other fid
            // yields NA.
            switch (Fid)
            {
                case FIDS.LAST_DATE_1:
                    var date = ExtractDateOrTimeFieldValueInfoFrom(Fid, rtMessageAdapter, IsUsingOffHourField).Value;
                    var time = ExtractDateOrTimeFieldValueInfoFrom(FIDS.LAST_TIME_1, rtMessageAdapter,
                            IsUsingOffHourField)
                        .Value;
                    if (time == NA.Val)
                    {
                        time = _latestTime.Value;
                    }

                    return Extensions.DateTimeExtensions.DateTimeExtensions.FromDateAndTime(date, time);
                case FIDS.LAST_TIME_1:
                    var newDate = ExtractDateOrTimeFieldValueInfoFrom(FIDS.LAST_DATE_1, rtMessageAdapter,
                        IsUsingOffHourField).Value;
                    if (newDate == NA.Val)
                    {
                        newDate = _latestDate.Value;
                    }

                    var newTime = ExtractDateOrTimeFieldValueInfoFrom(Fid, rtMessageAdapter, IsUsingOffHourField)
                        .Value;
                    return Extensions.DateTimeExtensions.DateTimeExtensions.FromDateAndTime(newDate, newTime);
                default:
                    return NA.Val;
            }
        }

        private static FieldValueInfo ExtractDateOrTimeFieldValueInfoFrom(FIDS fid,
            RealTime.RealTimeMessageAdapter rtMessageAdapter, bool preferOffHourFieldsIfIsOffHourMessage)
        {
            AppContracts.Contract.Requires(rtMessageAdapter != null);

            // Off-hour fields count only when the message is marked off-hour and the caller asked
            // to prefer them.
            var isOffHourMessage = rtMessageAdapter.IsOffHourMessage && preferOffHourFieldsIfIsOffHourMessage;
            switch (fid)
            {
                case FIDS.LAST_DATE_1:
                    var dateFid = fid;
                    // A missing regular date yields NA even when an off-hour date is present.
                    if (!rtMessageAdapter.TryGetFieldValue(dateFid, out var dateString))
                    {
                        return FieldValueInfo.NaValueInfo;
                    }

                    var date = NaConvert.Convert<int>(dateString);
                    var normalDateResult = new FieldValueInfo(date, false);
                    if (!isOffHourMessage)
                    {
                        return normalDateResult;
                    }

                    if (!rtMessageAdapter.TryGetFieldValue(FIDS.LAST_UNOFF_DATE_1, out var dateOffHourString))
                    {
                        return normalDateResult;
                    }

                    var offDate = NaConvert.Convert<int>(dateOffHourString);
                    // The off-hour date wins unless it is earlier than the regular one. For
                    // example, regular 5 with off-hour 5 gives the off-hour value flagged true,
                    // while off-hour 4 gives the regular value.
                    return offDate < date
                        ? normalDateResult
                        : new FieldValueInfo(offDate, true);
                case FIDS.LAST_TIME_1:
                    var timeFid = fid;
                    if (!rtMessageAdapter.TryGetFieldValue(timeFid, out var timeString))
                    {
                        return FieldValueInfo.NaValueInfo;
                    }

                    var time = NaConvert.Convert<int>(timeString);
                    var normalTimeResult = new FieldValueInfo(time, false);
                    if (!isOffHourMessage)
                    {
                        return normalTimeResult;
                    }

                    if (!rtMessageAdapter.TryGetFieldValue(FIDS.LAST_UNOFF_TIME_1, out var timeOffHourString))
                    {
                        return normalTimeResult;
                    }

                    var offTime = NaConvert.Convert<int>(timeOffHourString);
                    // Times follow the same rule, compared on their own without regard to which
                    // date was chosen.
                    return offTime < time
                        ? normalTimeResult
                        : new FieldValueInfo(offTime, true);
                default:
                    // Any other field is read as a plain int with no off-hour handling.
                    return !rtMessageAdapter.TryGetFieldValue(fid, out var resultString)
                        ? FieldValueInfo.NaValueInfo
                        : new FieldValueInfo(NaConvert.Convert<int>(resultString), false);
            }
        }

        protected override DateTime ConvertResult(DateTime res)
        {
            // Conversion needs the GMT offset, so this throws until AllAdditionalInfoReady is
            // true. GetResultList then propagates the exception and keeps the queued values.
            if (!AllAdditionalInfoReady)
            {
                throw new InvalidOperationException("Utc offset has not been updated yet.");
            }

            var newRes = NaConvert.Convert<DateTime>(res);
            newRes = Fetcher_Globals.ConvertToUtc(newRes, _gmtOffset.Value);
            // Date-type fields keep only the date part of the UTC-converted value, and time fields
            // keep the full timestamp.
            return FidType == FieldType.RT_DateType ? newRes.Date : newRes;
        }

        public override bool AllAdditionalInfoReady => _gmtOffset.HasValue &&
                                                       _latestDate.Value != NA.Val &&
                                                       _latestTime.Value != NA.Val;

        #region private member

        /// <summary>
        ///     Record down the GMT offset.
        /// </summary>
        private TimeSpan? _gmtOffset;

        /// <summary>
        ///     Record extra information needed while converting date or value to date time.
        ///     Latest Time.
        /// </summary>
        private FieldValueInfo _latestTime;

        /// <summary>
        ///     Record extra information needed while converting date or value to date time.
        ///     Latest Date.
        /// </summary>
        private FieldValueInfo _latestDate;

        private bool _isUsingOffHourField;

        /// <summary>
        /// Immutable pair of a date or time int and whether it came from an off-hour field. The
        /// shared NaValueInfo marks a value not yet seen.
        /// </summary>
        private class FieldValueInfo
        {
            private readonly int _value;
            private readonly bool _isOffHourValue;


            private static readonly FieldValueInfo _naValueInfo =
                new FieldValueInfo((int)NA.Val, false);

            public static FieldValueInfo NaValueInfo => _naValueInfo;

            public int Value => _value;

            public bool IsOffHourValue => _isOffHourValue;


            public FieldValueInfo(int value, bool isOffHourValue)
            {
                _value = value;
                _isOffHourValue = isOffHourValue;
            }
        }

        #endregion
    }

    /// <summary>
    /// Generic per-field request: each message adds one typed value to a queue, which GetResultList
    /// converts and drains. Subclasses change how the value is extracted and converted.
    /// </summary>
    internal class RTFieldRequest<T> : IRTFieldRequest
    {
        public readonly FIDS Fid;
        protected readonly FieldType FidType;

        public RTFieldRequest(FIDS fid, FieldType type)
        {
            Fid = fid;
            FidType = type;
            // Starting with NA means a first message that lacks the field queues NA.
            _lastSavedResult = ResultData<T>.Create(NA.NAFromT<T>(), false, false);
        }

        protected virtual T ConvertResult(T res) => res;

        public IList<ResultData> GetResultList() => ConvertListOfResults(_cachedResults);

        private IList<ResultData> ConvertListOfResults(IList<ResultData<T>> data)
        {
            // Every queued value goes through ConvertResult before the queue is cleared, so each
            // value is handed out once. If ConvertResult throws, Clear is never reached and the
            // queue stays intact.
            var newList = new List<ResultData>(data.Count);
            foreach (var value in data)
            {
                newList.Add(value.With(ConvertResult(value.Value)));
            }

            //clear list
            data.Clear();
            return newList;
        }

        protected virtual T TryGetValueFrom(RealTime.RealTimeMessageAdapter messageAdapter)
        {
            AppContracts.Contract.Requires(messageAdapter != null);

            // A message without this field repeats the last saved value, read back as a string so
            // it runs through the same mapping and checks.
            if (!messageAdapter.TryGetFieldValue(Fid, out var resultString))
            {
                resultString = _lastSavedResult.ValueAs<string>();
            }

            var res = MapResult(resultString, messageAdapter);
            // Decimal and integer values that are almost zero become NA, and other field types
            // pass unchanged.
            if (!ValidData(res, FidType))
            {
                res = NA.Val;
            }

            return NaConvert.Convert<T>(res);
        }

        private string MapResult(string res,
            RealTime.RealTimeMessageAdapter rtMessageAdapter)
        {
            AppContracts.Contract.Requires(rtMessageAdapter != null);

            // Uses the preference stored by the last SetExtraInfo call, so SetExtraInfo must
            // precede SetMessage for the same message.
            var isOffHourMessage = rtMessageAdapter.IsOffHourMessage && _preferOffHourFieldsIfIsOffHourMessage;
            switch (Fid)
            {
                case FIDS.PRICE_CURRENCY:
                    // GBX is the currency in UK exchanges that include London, Dublin, Belfast and Channel Islands
                    // Change to GBP to republish as member data
                    if (NaConvert.Convert<string>(res)
                        .Equals("GBX", StringComparison.InvariantCultureIgnoreCase))
                    {
                        return "GBP";
                    }

                    break;
                case FIDS.LAST_1:
                    // The off-hour value replaces the regular one only if the off-hour field is
                    // present, non-empty and not NA. Otherwise the regular value stands.
                    if (isOffHourMessage &&
                        rtMessageAdapter.TryGetFieldValue(FIDS.LAST_UNOFF_1,
                            out var offHourRtResultValue) &&
                        !string.IsNullOrEmpty(offHourRtResultValue) && offHourRtResultValue != NA.Val)
                    {
                        return offHourRtResultValue;
                    }

                    break;
                case FIDS.LAST_CHG:
                    if (isOffHourMessage &&
                        rtMessageAdapter.TryGetFieldValue(FIDS.LAST_UNOFF_CHG, out var offHourNetValue) &&
                        !string.IsNullOrEmpty(offHourNetValue) && offHourNetValue != NA.Val)
                    {
                        return offHourNetValue;
                    }

                    break;
                case FIDS.LAST_VOL_1:
                    if (isOffHourMessage &&
                        rtMessageAdapter.TryGetFieldValue(FIDS.LAST_UNOFF_VOL_1, out var offHourVolumeValue) &&
                        !string.IsNullOrEmpty(offHourVolumeValue) && offHourVolumeValue != NA.Val)
                    {
                        return offHourVolumeValue;
                    }

                    break;
            }

            return res;
        }

        public virtual void SetExtraInfo(RealTime.RealTimeMessageAdapter messageAdapter,
            bool preferOffHourFieldsIfIsOffHourMessage)
        {
            AppContracts.Contract.Requires(messageAdapter != null);

            // Only the preference is stored here, and the date/time override adds its own state on
            // top of this.
            _preferOffHourFieldsIfIsOffHourMessage = preferOffHourFieldsIfIsOffHourMessage;
        }

        public void SetMessage(RealTime.RealTimeMessageAdapter messageAdapter)
        {
            AppContracts.Contract.Requires(messageAdapter != null);

            //Store result
            var tmpResultData =
                ResultData<T>.Create(TryGetValueFrom(messageAdapter), true,
                    messageAdapter.IsOffHourMessage);
            // Each call queues exactly one entry, even when the field was absent, flagged as a new
            // bin and carrying the message's off-hour flag.
            _cachedResults.Add(tmpResultData);
            //Save value 
            _lastSavedResult = tmpResultData;
        }


        #region private members

        private bool _preferOffHourFieldsIfIsOffHourMessage;

        private readonly List<ResultData<T>> _cachedResults = new List<ResultData<T>>();

        private ResultData<T> _lastSavedResult;

        /// <summary>
        /// The base type needs no extra data, and only the date/time subclass overrides this.
        /// </summary>
        public virtual bool AllAdditionalInfoReady => true;

        public void ClearAllCachedResults() => _cachedResults.Clear();

        /// <summary>
        /// True while values are still waiting in the queue. GetResultList and
        /// ClearAllCachedResults both empty it.
        /// </summary>
        public bool ContainsResultsNeedToPushBack() => _cachedResults.Any();


        /// <summary>
        ///     Check if data is valid.
        /// </summary>
        /// <param name="data">data</param>
        /// <param name="type">field type</param>
        /// <returns>valid or not</returns>
        protected static bool ValidData(string data, FieldType type)
            => type != FieldType.RT_DecimalType && type != FieldType.RT_IntegerType ||
               !NaConvert.Convert<double>(data).AlmostEqual(0);

        public virtual void CancelAdditionalRequestsNeeded()
        {
        }

        #endregion
    }
}
