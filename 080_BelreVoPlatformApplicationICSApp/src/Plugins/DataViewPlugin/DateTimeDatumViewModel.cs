/*
 * Represents a date or time cell. The constructor keeps the raw input as UtcDateTime. It stores a
 * converted value as Data, using the given time zone for intraday cells and UTC otherwise. The
 * display string is built separately by StringDate from the date format and an optional time part.
 */
using System;
using System.Diagnostics.Contracts;

using BelreVo.Platform.Application.ICS.Extensions;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.DataViewPlugin
{
    public class DateTimeDatumViewModel : DatumViewModel<DateTime>
    {
        private readonly bool _isIntraday;
        private readonly TimeZoneInfo _timeZone;
        private readonly DateTime _utcDateTime;
        
        public bool IsIntraday => _isIntraday;
        public TimeZoneInfo TimeZone => _timeZone;
        public DateTime UtcDateTime => _utcDateTime;

        private static string StringDate(DateTime date, DateFormatInfo dateFormat, TimeZoneInfo timeZone, bool isIntraday, bool specifyDate)
        {
            // An NA date short-circuits to the NA string before any conversion or formatting.
            if (NA.Val == date)
            {
                return NA.NAFromT<string>();
            }
            // With specifyDate and isIntraday both true, the format is the date format followed by
            // " HH:mm:ss". With both false, the format is empty, and DateTime.ToString then uses
            // the general format.
            var format = (specifyDate ? dateFormat.DotNetFormatString : String.Empty) + (isIntraday ? " HH:mm:ss" : String.Empty);
            if(isIntraday)
            {
                date = date.ConvertTimeFromTimeAndSalesUtc(timeZone);
            }
            return date.ToString(format);
        }
        
        /// <summary>
        /// The display string converts time zones only for intraday cells, whereas Data is always
        /// converted, with UTC standing in for the zone on non-intraday cells.
        /// </summary>
        public DateTimeDatumViewModel(DateTime data, TimeZoneInfo timeZone, bool isIntraday, DateFormatInfo dateFormat, bool specifyDate) : base(data.ConvertTimeFromTimeAndSalesUtc(isIntraday ? timeZone : TimeZoneInfo.Utc), StringDate(data, dateFormat, timeZone, isIntraday, specifyDate), System.Windows.Media.Colors.Black, System.Windows.Media.Colors.White)
        {
            _timeZone = timeZone;
            _utcDateTime = data;
            _isIntraday = isIntraday;
        }
    }
}
