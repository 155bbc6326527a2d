using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Application.Controls.DateControls;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs
{
    /// <summary>
    /// Controls the DateTimeWidgetView, which allows updating of start and end times and dates
    /// </summary>
    public class DateTimeWidgetViewModel: BaseDialogViewModel
    {
                #region private members

        private readonly ObservableProperty<DateTime> _startTime;
        private readonly ObservableProperty<DateTime> _endTime;
        private readonly DateWidgetViewModel _startDate;
        private readonly DateWidgetViewModel _endDate;
        private readonly bool _showTime;

        public bool ShowTime
        {
            get { return this._showTime; }
        }

        public DateTime DefaultTime
        {
            get
            {
                // All times sit on one fixed day five days after DateTime.MinValue, so only the
                // time of day differs and start and end times can be compared directly.
                return DateTime.MinValue + TimeSpan.FromDays(5);
            }
        }

        public DateTime StartTime
        {
            get { return this._startTime.Value; }
            // Any date part of the value is dropped; only TimeOfDay is kept on the fixed day.
            set { this._startTime.Value = this.DefaultTime + value.TimeOfDay; }
        }
        public DateTime EndTime
        {
            get { return this._endTime.Value; }
            set { this._endTime.Value = this.DefaultTime + value.TimeOfDay; }
        }
        public DateWidgetViewModel StartDate
        {
            get { return this._startDate; }
        }
        public DateWidgetViewModel EndDate
        {
            get { return this._endDate; }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="DateTimeWidgetViewModel" /> class.
        /// </summary>
        /// <param name="currentStartDate">Selected start date/time of the chart.</param>
        /// <param name="currentEndDate">Selected end date/time of the chart.</param>
        /// <param name="dateOptions">List of all possible relative dates.</param>
        /// <param name="showTime">If false, time will not be displayed in the dialog, and will be default for dates.</param>
        /// <param name="services">Service locator.</param>
        public DateTimeWidgetViewModel(DateTime currentStartDate, DateTime currentEndDate, IEnumerable<ContextRelativeDate> dateOptions, bool showTime, IServiceProvider services)
            : base(services)
        {
            Contract.Requires(dateOptions != null);

            this.Width = 350;
            this.Height = 180;
            
            // Times and dates are kept apart: the time properties hold only the time of day, and
            // the date widgets take the full DateTime.
            this._startTime = this.CreateProperty(nameof(this.StartTime), this.DefaultTime + currentStartDate.TimeOfDay);
            this._endTime = this.CreateProperty(nameof(this.EndTime), this.DefaultTime + currentEndDate.TimeOfDay);

            this._startDate = new DateWidgetViewModel(dateOptions, new ContextRelativeDate(currentStartDate), this.Services);
            this._endDate = new DateWidgetViewModel(dateOptions, new ContextRelativeDate(currentEndDate), this.Services);

            // This only records whether time is shown; the time properties above are filled either
            // way.
            this._showTime = showTime;
        }

        #endregion
    }
}
