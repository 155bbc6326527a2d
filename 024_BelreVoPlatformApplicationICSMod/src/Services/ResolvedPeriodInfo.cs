/*
 * Holds a resolved period as immutable values: the absolute start and end DateTimes, their
 * ContextRelativeDate forms built once in the constructor, and the supplied DateSpan.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General.Frequency;

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    public class ResolvedPeriodInfo
    {
        private readonly DateTime _absoluteStartDateTime;

        private readonly DateTime _absoluteEndDateTime;

        private readonly ContextRelativeDate _absoluteStartDateCrd;

        private readonly ContextRelativeDate _absoluteEndDateCrd;

        private readonly DateSpan _dateSpan;

        public DateSpan DateRange
        {
            get { return _dateSpan; }
        }

        public ContextRelativeDate AbsoluteStartDateCrd
        {
            get { return _absoluteStartDateCrd; }
        }

        public ContextRelativeDate AbsoluteEndDateCrd
        {
            get { return _absoluteEndDateCrd; }
        }

        public DateTime AbsoluteStartDateTime
        {
            get { return _absoluteStartDateTime; }
        }

        public DateTime AbsoluteEndDateTime
        {
            get { return _absoluteEndDateTime; }
        }

        public ResolvedPeriodInfo(DateTime absoluteStartDate, DateTime absoluteEndDate, DateSpan dateSpan)
        {
            // Only the DateSpan is checked. The two DateTimes are stored as given, with no check
            // that the start comes before the end.
            Contract.Requires(dateSpan != null);

            _absoluteStartDateTime = absoluteStartDate;
            _absoluteEndDateTime = absoluteEndDate;
            // The time of day is passed only when it is not midnight. A start at 09:30 gets a
            // 09:30 time, while a start at exactly 00:00 is built with a null time; the end date
            // follows the same rule.
            _absoluteStartDateCrd = new ContextRelativeDate(_absoluteStartDateTime,
                _absoluteStartDateTime.TimeOfDay == TimeSpan.Zero ? null : (TimeSpan?)_absoluteStartDateTime.TimeOfDay);
            _absoluteEndDateCrd = new ContextRelativeDate(_absoluteEndDateTime,
                _absoluteEndDateTime.TimeOfDay == TimeSpan.Zero ? null : (TimeSpan?)_absoluteEndDateTime.TimeOfDay);
            _dateSpan = dateSpan;
        }
    }
}
