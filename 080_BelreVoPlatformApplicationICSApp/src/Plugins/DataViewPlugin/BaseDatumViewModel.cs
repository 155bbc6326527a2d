/*
 * Wraps one grid cell value with its display text and colours, and orders cells by their
 * underlying value. The static factories inspect the runtime type of a raw datum and pick a
 * concrete subclass. Numbers, strings and NA markers become DatumViewModel<T>, dates become
 * DateTimeDatumViewModel, and tenor axis values become TenorXDatumViewModel. The display string is
 * fixed when the cell is built and is never recomputed from Data. Comparison always converts the
 * other cell's data into this cell's data type before comparing.
 */
using System;
using System.Diagnostics.Contracts;

using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using BelreVo.Platform.Application.ICS.General.Axis;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.DataViewPlugin
{
    public abstract class BaseDatumViewModel : IComparable, IComparable<BaseDatumViewModel>
    {
        private readonly IComparable _data;
        private readonly string _dataAsString;
        private readonly System.Windows.Media.Color _textColor;
        private System.Windows.Media.Color _backgroundColor;

        /// <summary>
        /// Branch order matters. Each numeric check runs before the NA and string checks, so a
        /// boxed number is never treated as text.
        /// </summary>
        private static BaseDatumViewModel Create(object datum, TimeZoneInfo timezone, DateFormatInfo dateFormat, int decimalPrecision, bool isIntraday, System.Windows.Media.Color textColor, System.Windows.Media.Color backgroundColor)
        {
            if (datum is float || datum is double)
            {
                // float and double both become DatumViewModel<double>, formatted as "N" plus the
                // precision. For example, a precision of 2 gives "N2", so 1234.5 displays as
                // "1,234.50" under a culture that groups with commas.
                var num = NaConvert.Convert<double>(datum);
                return new DatumViewModel<double>(num, num == NA.Val ? (string)NA.Val : num.ToString(string.Format("N{0}", decimalPrecision)), textColor, backgroundColor);
            }
            if (datum is int || datum is long)
            {
                // int and long are both widened to long and use the default integer format, so
                // decimalPrecision has no effect here.
                var num = NaConvert.Convert<long>(datum);
                return new DatumViewModel<long>(num, num == NA.Val ? (string)NA.Val : num.ToString(), textColor, backgroundColor);
            }
            if (datum is DateTime)
            {
                // The textColor and backgroundColor arguments are not passed on:
                // DateTimeDatumViewModel always uses black on white and always includes the date
                // part.
                return new DateTimeDatumViewModel(NaConvert.Convert<DateTime>(datum), timezone, isIntraday, dateFormat, true);
            }
            if (datum is NA)
            {
                return new DatumViewModel<string>((string)NA.Val, (string)NA.Val, textColor, backgroundColor);
            }
            if (datum is string)
            {
                var str = NaConvert.Convert<string>(datum);
                return new DatumViewModel<string>(str, str, textColor, backgroundColor);
            }
            // A null datum fails every check and reaches this line, where GetType throws a
            // NullReferenceException before the message is built.
            throw new NotImplementedException(string.Format("Unknown type for grid update: {0}", datum.GetType()));
        }

        /// <summary>
        /// Non-axis cells are always treated as non-intraday in UTC.
        /// </summary>
        internal static BaseDatumViewModel Create(object datum, DateFormatInfo dateFormat, int decimalPrecision, System.Windows.Media.Color textColor, System.Windows.Media.Color backgroundColor) => Create(datum, TimeZoneInfo.Utc, dateFormat, decimalPrecision, false, textColor, backgroundColor);

        /// <summary>
        /// Unlike Create, a DateTime on a NoOp axis honours specifyDate. Any other NoOp datum falls
        /// back to Create with two decimals and black on white. Tenor values pass through a float
        /// conversion before being widened to double.
        /// </summary>
        internal static BaseDatumViewModel CreateXAxisDatum(object datum, XAxisType xAxisType, TimeZoneInfo timezone, bool isIntraday, DateFormatInfo dateFormat, bool specifyDate)
        {
            switch (xAxisType)
            {
                case XAxisType.NoOp:
                    if (datum is DateTime)
                    {
                        return new DateTimeDatumViewModel(NaConvert.Convert<DateTime>(datum), timezone, isIntraday, dateFormat, specifyDate);
                    }
                    return Create(datum, timezone, dateFormat, 2, isIntraday, System.Windows.Media.Colors.Black, System.Windows.Media.Colors.White);
                case XAxisType.Tenor:
                    return new TenorXDatumViewModel(NaConvert.Convert<float>(datum));
                default:
                    throw new ArgumentOutOfRangeException("xAxisType");
            }
        }

        public IComparable Data => _data;

        public System.Windows.Media.Color TextColor => _textColor;
        /// <summary>
        /// Background colour is the only mutable state, so a cell can be re-highlighted without
        /// being rebuilt. Text colour stays fixed.
        /// </summary>
        public System.Windows.Media.Color BackgroundColor
        {
            get => _backgroundColor;
            set => _backgroundColor = value;
        }

        /// <summary>
        /// A null other sorts this cell after it. The conversion is one-sided: comparing a long
        /// cell with a double cell converts the double to long, so a.CompareTo(b) and
        /// b.CompareTo(a) may use different types.
        /// </summary>
        public int CompareTo(BaseDatumViewModel other)
        {
            if (other == null)
            {
                return 1;
            }
            object obj = other.Data;
            if (obj.GetType() != Data.GetType())
            {
                obj = NaConvert.ChangeType(other.Data, Data.GetType());
            }
            return Data.CompareTo(obj);
        }

        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            return _dataAsString;
        }

        protected BaseDatumViewModel(IComparable data, string dataAsString, System.Windows.Media.Color textColor, System.Windows.Media.Color backgroundColor)
        {
            _textColor = textColor;
            _backgroundColor = backgroundColor;
            _data = data;
            _dataAsString = dataAsString;
        }

        /// <summary>
        /// Any argument that is not a BaseDatumViewModel becomes null here, so it compares as
        /// smaller and the result is 1.
        /// </summary>
        public int CompareTo(object obj) => CompareTo(obj as BaseDatumViewModel);
    }
}
