/*
 * Holds the values a PcmPlugin view shows for one ticker and its benchmark, filled in piece by
 * piece from PcmPoint objects. PcmData keeps the begin and end dates as observable properties and
 * derives display versions of them, which are shifted into a time zone only in intraday mode.
 * AbsoluteSingleData adds the ticker's identity, its percent change and return, and the gaps
 * against a benchmark. Its two subclasses read either begin/end point pairs or range statistics.
 * Each Update call checks the point's runtime type and data type and writes only the fields that
 * match, so a full record needs one call per series and value kind; fields with no data stay
 * NA.Val.
 */
using System;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.PcmPlugin;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using BelreVo.Platform.Application.ICS.Model.Services;
using BelreVo.Platform.Application.ICS.Utilities;
using ValueType = BelreVo.Platform.Application.ICS.General.PcmPlugin.ValueType;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.PcmPlugin
{
    /// <summary>
    /// A base class for holding PcmPlugin view model data.
    /// </summary>
    public abstract class PcmData : ViewModelBase
    {
        protected PcmData(IServiceProvider services)
            : base(services)
        {
            // Both dates start as NA.Val cast to DateTime, intraday mode starts off, and the time
            // zone starts as the TimeZone of the host settings service.
            _beginDate = CreateProperty("BeginDate", (DateTime)NA.Val);
            _endDate = CreateProperty("EndDate", (DateTime)NA.Val);
            _isIntradayMode = CreateProperty("IsIntradayMode", false);
            _timeZone = CreateProperty("TimeZone", Services.GetServiceOrThrow<IHostSettingsService>().TimeZone);

            _displayBeginDateTime = ComputeProperty("DisplayBeginDateTime", () => GetDisplayDateTime(BeginDate));
            _displayEndDateTime = ComputeProperty("DisplayEndDateTime", () => GetDisplayDateTime(EndDate));
            // Each display value lists every property its getter reads: its own date, TimeZone and
            // IsIntradayMode. Any new input to GetDisplayDateTime needs a matching pair of
            // AddDependency calls here.
            _displayBeginDateTime.AddDependency(this, "BeginDate");
            _displayEndDateTime.AddDependency(this, "EndDate");
            _displayBeginDateTime.AddDependency(this, "TimeZone");
            _displayEndDateTime.AddDependency(this, "TimeZone");
            _displayBeginDateTime.AddDependency(this, "IsIntradayMode");
            _displayEndDateTime.AddDependency(this, "IsIntradayMode");
        }

        /// <summary>
        /// Returns the date unchanged unless intraday mode is on, and also returns
        /// DateTime.MinValue and DateTime.MaxValue unchanged, so no time zone shift is applied at
        /// the edges of the DateTime range. Otherwise the date is converted through the
        /// ConvertTimeFromTimeAndSalesUtc extension using TimeZone.
        /// </summary>
        private DateTime GetDisplayDateTime(DateTime utcDate)
        {
            if (!IsIntradayMode || (utcDate == DateTime.MinValue) || (utcDate == DateTime.MaxValue)) return utcDate;
            return utcDate.ConvertTimeFromTimeAndSalesUtc(TimeZone);
        }

        /// <summary>
        /// Compares only runtime types. Subclasses call this first and then add their own fields. A
        /// null other throws here, because GetType is called on it.
        /// </summary>
        public virtual Boolean SameFields(PcmData other)
        {
            return GetType() == other.GetType();
        }

        public DateTime DisplayBeginDateTime
        {
            get { return _displayBeginDateTime.Value; }
        }

        public DateTime DisplayEndDateTime
        {
            get { return _displayEndDateTime.Value; }
        }
        
        public TimeZoneInfo TimeZone
        {
            get { return _timeZone.Value; }
            set { _timeZone.Value = value; }
        }

        public bool IsIntradayMode
        {
            get { return _isIntradayMode.Value; }
            set { _isIntradayMode.Value = value; }
        }

        /// <summary>
        /// Internal, so only code in this assembly, such as the Update methods, can set the dates
        /// that drive the display values.
        /// </summary>
        internal DateTime BeginDate
        {
            get { return _beginDate.Value; }
            set { _beginDate.Value = value; }
        }

        internal DateTime EndDate
        {
            get { return _endDate.Value; }
            set { _endDate.Value = value; }
        }

        readonly ObservableProperty<DateTime> _beginDate;
        readonly ObservableProperty<DateTime> _endDate;
        private readonly ObservableProperty<bool> _isIntradayMode;
        private readonly ObservableProperty<TimeZoneInfo> _timeZone;
        readonly ComputedProperty<DateTime> _displayBeginDateTime;
        readonly ComputedProperty<DateTime> _displayEndDateTime;
        
       }

    /// <summary>
    /// Holds Pcm singular data for a single ticker.
    /// </summary>
    public abstract class AbsoluteSingleData : PcmData
    {
        /// <summary>
        /// Applies one data point to this record. Each subclass picks which point types and data
        /// types it reads and ignores the rest.
        /// </summary>
        public abstract void Update(PcmPoint point);

        public AbsoluteSingleData(IServiceProvider services)
            : base(services)
        {
            // Ticker and IdName start as "--" and the numeric fields as NA.Val, while Currency and
            // BenchmarkName are left null.
            Ticker = "--";
            IdName = "--";
            BeginDate = (DateTime)NA.Val;
            EndDate = (DateTime)NA.Val;
            PercentChange = NA.Val;
            PercentReturn = NA.Val;
            BenchmarkPercentChange = NA.Val;
            BenchmarkPercentReturn = NA.Val;
        }

        /// <summary>
        /// Only ChangeValue points are read. CLOSE_PRICE sets the benchmark percent change and
        /// TOTAL_RETURN sets the benchmark percent return; any other point or data type leaves the
        /// record unchanged.
        /// </summary>
        public void UpdateBenchmarkChange(PcmPoint point)
        {
            ChangeValue cp = point as ChangeValue;
            if (cp == null) return;

            if (cp.DataType == SeriesDataType.CLOSE_PRICE)
            {
                BenchmarkPercentChange = cp.Value;
            }
            else if (cp.DataType == SeriesDataType.TOTAL_RETURN)
            {
                BenchmarkPercentReturn = cp.Value;
            }
        }

        public string Ticker { get; set; }

        public string IdName { get; set; }

        public string Currency { get; set; }

        public double PercentChange { get; set; }

        public double PercentReturn { get; set; }

        public double BenchmarkPercentChange { get; set; }

        public double BenchmarkPercentReturn { get; set; }

        public string BenchmarkName { get; set; }

        /// <summary>
        /// The cast cannot fail, because the base check has already required other to have this
        /// exact runtime type. Only Ticker, Currency and BenchmarkName decide sameness; IdName, the
        /// dates and the numbers do not.
        /// </summary>
        public override Boolean SameFields(PcmData other)
        {
            if (!base.SameFields(other))
                return false;
            var ra = (AbsoluteSingleData)other;
            return ra.Ticker == this.Ticker &&
                   ra.Currency == this.Currency &&
                   ra.BenchmarkName == this.BenchmarkName;
        }

        /// <summary>
        /// Computed on every read. Example: PercentChange 5.2 and BenchmarkPercentChange 3.0 give
        /// 2.2. If either side is still NA.Val, the result is NA.Val.
        /// </summary>
        public double PercentChangeDiff
        {
            get
            {
                if (PercentChange != NA.Val && BenchmarkPercentChange != NA.Val)
                    return PercentChange - BenchmarkPercentChange;
                return NA.Val;
            }
        }

        /// <summary>
        /// Uses the same rule for total return: both sides must be filled before their difference
        /// is returned.
        /// </summary>
        public double PercentReturnDiff
        {
            get
            {
                if (PercentReturn != NA.Val && BenchmarkPercentReturn != NA.Val)
                    return PercentReturn - BenchmarkPercentReturn;
                return NA.Val;
            }
        }
    }

    /// <summary>
    /// Holds Pcm singular data for a single ticker using a date point.
    /// </summary>
    public class AbsoluteSinglePointData : AbsoluteSingleData
    {
        /// <summary>
        /// All eight begin and end values start as NA.Val until a PointPair with a matching data
        /// type arrives.
        /// </summary>
        public AbsoluteSinglePointData(IServiceProvider services)
            : base(services)
        {
            BeginDateHighPrice = NA.Val;
            BeginDateLowPrice = NA.Val;
            BeginDateClosePrice = NA.Val;
            BeginDateVolume = NA.Val;
            EndDateHighPrice = NA.Val;
            EndDateLowPrice = NA.Val;
            EndDateClosePrice = NA.Val;
            EndDateVolume = NA.Val;
        }

        public double BeginDateHighPrice { get; set; }

        public double BeginDateLowPrice { get; set; }

        public double BeginDateClosePrice { get; set; }

        public double BeginDateVolume { get; set; }

        public double EndDateHighPrice { get; set; }

        public double EndDateLowPrice { get; set; }

        public double EndDateClosePrice { get; set; }

        public double EndDateVolume { get; set; }

        /// <summary>
        /// Updates AbsoluteSinglePointData with PcmPoint information.
        /// </summary>
        public override void Update(PcmPoint point)
        {
            // The pair check and the change check below are independent, and neither returns
            // early. A pair of any data type sets Ticker, IdName and both dates, and those dates
            // feed the display dates. Its values are stored only for CLOSE_PRICE, HIGH_PRICE,
            // LOW_PRICE or VOLUME.
            PointPair<double> pp = point as PointPair<double>;
            if (pp != null)
            {
                Ticker = pp.Ticker;
                IdName = pp.IdName;
                BeginDate = pp.BeginPoint.ValueDate;
                EndDate = pp.EndPoint.ValueDate;
                if (pp.DataType == SeriesDataType.CLOSE_PRICE)
                {
                    BeginDateClosePrice = pp.BeginPoint.Value;
                    EndDateClosePrice = pp.EndPoint.Value;
                }
                else if (pp.DataType == SeriesDataType.HIGH_PRICE)
                {
                    BeginDateHighPrice = pp.BeginPoint.Value;
                    EndDateHighPrice = pp.EndPoint.Value;
                }
                else if (pp.DataType == SeriesDataType.LOW_PRICE)
                {
                    BeginDateLowPrice = pp.BeginPoint.Value;
                    EndDateLowPrice = pp.EndPoint.Value;
                }
                else if (pp.DataType == SeriesDataType.VOLUME)
                {
                    BeginDateVolume = pp.BeginPoint.Value;
                    EndDateVolume = pp.EndPoint.Value;
                }
            }

            // Change values fill the ticker's own percent change or return; benchmark values go
            // through UpdateBenchmarkChange instead.
            ChangeValue cp = point as ChangeValue;
            if (cp != null)
            {
                if (cp.DataType == SeriesDataType.CLOSE_PRICE)
                {
                    PercentChange = cp.Value;
                }
                else if (cp.DataType == SeriesDataType.TOTAL_RETURN)
                {
                    PercentReturn = cp.Value;
                }
            }
        }
    }

    /// <summary>
    /// Holds Pcm singular data for a single ticker using a date range.
    /// </summary>
    public class AbsoluteSingleRangeData : AbsoluteSingleData
    {
        public AbsoluteSingleRangeData(IServiceProvider services)
            : base(services)
        {
            HighPrice = NA.Val;
            LowPrice = NA.Val;
            AvgPrice = NA.Val;
            HighVol = NA.Val;
            LowVol = NA.Val;
            AvgVol = NA.Val;
        }

        public double HighPrice { get; set; }

        public double LowPrice { get; set; }

        public double AvgPrice { get; set; }

        public double HighVol { get; set; }

        public double LowVol { get; set; }

        public double AvgVol { get; set; }

        public override void Update(PcmPoint point)
        {
            //Handle point in range data.
            PointInRange<double> rp = point as PointInRange<double>;
            // Identity and dates are copied for any double range point, but a value is kept only
            // for three pairings: HIGH_PRICE with HIGH, LOW_PRICE with LOW, and CLOSE_PRICE with
            // AVERAGE. For example, a HIGH_PRICE point with ValueType AVERAGE updates the dates
            // but no price field.
            if (rp != null)
            {
                Ticker = rp.Ticker;
                IdName = rp.IdName;
                BeginDate = rp.StartDate;
                EndDate = rp.EndDate;
                if (rp.DataType == SeriesDataType.HIGH_PRICE)
                {
                    if (rp.ValueType == ValueType.HIGH)
                    {
                        HighPrice = rp.Point.Value;
                    }
                }
                else if (rp.DataType == SeriesDataType.LOW_PRICE)
                {
                    if (rp.ValueType == ValueType.LOW)
                    {
                        LowPrice = rp.Point.Value;
                    }
                }
                else if (rp.DataType == SeriesDataType.CLOSE_PRICE)
                {
                    if (rp.ValueType == ValueType.AVERAGE)
                    {
                        AvgPrice = rp.Point.Value;
                    }
                }
            }

            // Volume arrives as a float range point and is widened to double. Unlike the double
            // case, it does not touch Ticker, IdName or the dates. One VOLUME series fills
            // HighVol, LowVol or AvgVol according to its ValueType.
            PointInRange<float> volp = point as PointInRange<float>;
            if (volp != null)
            {
                if (volp.DataType == SeriesDataType.VOLUME)
                {
                    if (volp.ValueType == ValueType.HIGH)
                    {
                        HighVol = volp.Point.Value;
                    }
                    else if (volp.ValueType == ValueType.LOW)
                    {
                        LowVol = volp.Point.Value;
                    }
                    else if (volp.ValueType == ValueType.AVERAGE)
                    {
                        AvgVol = volp.Point.Value;
                    }
                }
            }

            // As in the point variant, a ChangeValue with CLOSE_PRICE or TOTAL_RETURN fills the
            // ticker's own percent change or return.
            ChangeValue cp = point as ChangeValue;
            if (cp != null)
            {
                if (cp.DataType == SeriesDataType.CLOSE_PRICE)
                {
                    PercentChange = cp.Value;
                }
                else if (cp.DataType == SeriesDataType.TOTAL_RETURN)
                {
                    PercentReturn = cp.Value;
                }
            }
        }
    }
}
