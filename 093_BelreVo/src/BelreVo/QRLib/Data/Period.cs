/*
 * Represents a year, half-year or quarter as a value type that can be built from text such as
 * 2018Q1, 2018H2 or 2018, or from a date. Periods can be shifted by whole periods, subtracted,
 * compared by their end month and formatted in several ways. Each Period keeps a year, a period
 * number and a PeriodType, and holds the raw text separately in Value. The file also has WPF
 * radio-button converters for PeriodType and PeriodSlice, DateSlice for two-character interval
 * codes such as 3M, and DateHelper for weekday-based end-of-week, end-of-month and working-day
 * dates.
 */
using System;
using System.Text.RegularExpressions;
using System.Windows.Data;
using Newtonsoft.Json;

namespace BelreVo.QRLib.Data
{
    struct Period
	{
		/// <summary>
		/// Reading returns the text last stored by Set, SetBeginOf or SetEndOf. Writing runs the
		/// full parse in Set, so year, period and type change too.
		/// </summary>
		public string Value
		{
			get
			{ return _value; }
			set
			{ Set(value); }
		}

        /// <summary>
        /// Copies all four fields, including the stored text. Operator + and the Get…Of methods use
        /// it to hand back an independent value.
        /// </summary>
        public Period(Period period)
        {
            _year = period._year;
            _period = period._period;
            _type = period._type;
            _value = period._value;
        }
        public Period(string period_)
        {
            // Assigning a zeroed struct first makes every field definitely assigned, which the
            // struct constructor needs before it may call the instance method Set.
            this = new Period();
            Set(period_);
        }
        /// <summary>
        /// Derives the period that contains the date. For eYear, or any other type, _period stays
        /// 0, matching FirstPeriod and LastPeriod for years.
        /// </summary>
        public Period(DateTime datetime, PeriodType periodType)
        {
            this = new Period();
            _year = datetime.Year;
            _type = periodType;
            switch (periodType)
            {
                case PeriodType.eSemester:
                    // Months 1 to 6 fall in semester 1. August (month 8) gives semester 2.
                    _period = datetime.Month <= 6 ? 1 : 2;
                    break;
                case PeriodType.eQuarter:
                    // Three months per quarter. August gives quarter 3 and December gives quarter
                    // 4.
                    _period = datetime.Month <= 3 ? 1 : datetime.Month <= 6 ? 2 : datetime.Month <= 9 ? 3 : 4;
                    break;
                case PeriodType.eYear:
                default:
                    break;
            }
        }

        public override bool Equals(object obj)
        {
            // The exact type must match, so a boxed value of any other type is never equal.
            if (obj == null || GetType() != obj.GetType())
            {
                return false;
            }
            Period p = (Period)obj;
            return this == p;
        }
        public override int GetHashCode()
        {
            // Combines the same three fields that == compares, so equal periods always hash alike.
            // For example, year 2018 with period 3 gives 201800 + type*10 + 3.
            return _year*100 + (Int32)_type * 10 + _period;
        }
        public static bool operator == (Period period1, Period period2)
        {
            // Equality ignores _value, so two periods parsed from different texts that yield the
            // same year, type and number are equal.
            return period1._year==period2._year && period1._period==period2._period && period1._type==period2._type;
        }
        public static bool operator != (Period period1, Period period2)
        {
            return !(period1 == period2);
        }
        public bool IsInvalid()
        {
            // A zero year marks a default or unparsed Period. A quarter or semester with number 0
            // is also treated as invalid, while a year type is valid with period 0.
            return _year == 0 || (_type != PeriodType.eYear && _period == 0);
        }
        public bool IsPeriodType(PeriodType type)
        {
            return _type == type;
        }
        public bool HasSamePeriodType(Period period)
        {
            return _type == period._type;
        }
        //Output period as a string
        public override string ToString()
        {
            return AsString();
        }
        //Output period in format used by FDS
        public string AsFDS(bool bIsCalendar)
        {
            // Quarters get a C or F suffix from the calendar flag, for example 2018/3C or 2018/3F.
            // Semesters give 2018/1S and years give 2018. An unrecognised type yields an empty
            // string.
            switch (_type)
            {
                case PeriodType.eYear:
                    return string.Format("{0:D}", _year);
                case PeriodType.eQuarter:
                    return string.Format("{0:D}/{1:D}{2:S}", _year, _period, bIsCalendar ? "C" : "F");
                case PeriodType.eSemester:
                    return string.Format("{0:D}/{1:D}S", _year, _period);
                default:
                    return "";
            }
        }
        //Output period in displayable way, such as 2018, 2018Q1, 2018H1
        public string AsString()
        {
            // Any type other than quarter or semester is printed as the bare year.
            if (_type == PeriodType.eQuarter)
            {
                return string.Format("{0:D}Q{1:D}", _year, _period);
            }
            else if (_type == PeriodType.eSemester)
            {
                return string.Format("{0:D}H{1:D}", _year, _period);
            }
            else
            {
                return string.Format("{0:D}", _year);
            }
        }
        //Output period in displayable way with Q,H on the LEFT, such as Q1 18, H1 18
        public string AsYYYPP()
        {
            if (_type == PeriodType.eQuarter)
            {
                // The year is reduced to two digits and zero-padded, so 2005Q3 becomes "Q3 05".
                return string.Format("Q{1:D} {0:D2}", _year % 100, _period);
            }
            else if (_type == PeriodType.eSemester)
            {
                return string.Format("H{1:D} {0:D2}", _year % 100, _period);
            }
            else
            {
                return string.Format("{0:D}", _year);
            }
        }
        // End of period date
        public string AsMMYYYY()
        {
            // End month of the period: Q2 gives 6, H1 gives 6 and a year gives 12. The result is
            // "(6/2018)", with the month not padded.
            Int32 mm = _type == PeriodType.eQuarter ? 3 * _period : _type == PeriodType.eSemester ? 6 * _period : 12;
            return string.Format("({1:D}/{0:D})", _year, mm);
        }
        //Parse a string
        public bool Set(string value)
        {
            // The text is stored before matching. When no four-digit run is found, Set returns
            // false and year, period and type keep their earlier values.
            _value = value;
            // The pattern is not anchored, so the first four-digit run anywhere in the text is
            // taken as the year. An optional word character and an optional digit may follow it.
            System.Text.RegularExpressions.Regex regex = new System.Text.RegularExpressions.Regex(@"(?<year>[0-9][0-9][0-9][0-9])(?<type>\w?)(?<period>[0-9]?)");
            System.Text.RegularExpressions.Match m = regex.Match(value);
            if (!m.Success)
            {
                return false;
            }

            _year = Convert.ToInt32(m.Groups[@"year"].Value);
            // Resets to a plain year before the optional suffix is read.
            _period = 0;
            _type = PeriodType.eYear;
            // For "2018Q1", type is "Q" and period is "1", giving quarter 1. For "2018", the
            // period group is empty, so TryParse fails, writes 0 into _period, and the type stays
            // eYear.
            if (Int32.TryParse(m.Groups[@"period"].Value, out _period ))
            {
                switch (m.Groups["type"].Value)
                {
                    case "Q":
                        _type = PeriodType.eQuarter;
                        break;
                    case "H":
                        _type = PeriodType.eSemester;
                        break;
                    // Any other letter followed by a digit yields a year type that still carries
                    // the parsed digit in _period.
                    default:
                        _type = PeriodType.eYear;
                        break;
                }
            }
            return true;
        }
        /// <summary>
        /// Keeps the year and switches to the first sub-period of the new type, so
        /// 2018Q3.SetBeginOf(eSemester) gives 2018H1. _type must be set first because FirstPeriod
        /// reads it.
        /// </summary>
        public bool SetBeginOf(PeriodType periodtype)
        {
            _type = periodtype;
            _period = FirstPeriod();
            // Refreshes Value so it matches the new fields.
            _value = ToString();
            return true;
        }
        public bool SetEndOf(PeriodType periodtype)
        {
            // Same as SetBeginOf but moves to the last sub-period, so 2018Q1.SetEndOf(eQuarter)
            // gives 2018Q4.
            _type = periodtype;
            _period = LastPeriod();
            _value = ToString();
            return true;
        }
        public Period GetBeginOfPeriod(PeriodType periodtype)
        {
            // Works on a copy, so the current period is left unchanged.
            Period p = new Period(this);
            p.SetBeginOf(periodtype);
            return p;
        }
        public Period GetEndOfPeriod(PeriodType periodtype)
        {
            Period p = new Period(this);
            p.SetEndOf(periodtype);
            return p;
        }
        private Int32 NbPeriodsPerYear()
        {
            switch (_type)
            {
                case PeriodType.eYear:
                    return 1;
                case PeriodType.eSemester:
                    return 2;
                case PeriodType.eQuarter:
                    return 4;
                default:
                    return 1;
            }
        }
        /// <summary>
        /// Years have no sub-period and use 0. Quarters and semesters start at 1.
        /// </summary>
        private Int32 FirstPeriod()
        {
            switch (_type)
            {
                case PeriodType.eYear:
                    return 0;
                default:
                    return 1;
            }
        }
        private Int32 LastPeriod()
        {
            switch (_type)
            {
                case PeriodType.eYear:
                    return 0;
                case PeriodType.eSemester:
                    return 2;
                case PeriodType.eQuarter:
                    return 4;
                default:
                    return 0;
            }
        }
        /// <summary>
        /// p is a by-value copy, so changing its fields here never touches the caller's period.
        /// Negative i moves backwards. Example: 2018Q3 + 3 gives i = 6, which exceeds 4, so i
        /// becomes 2 and the year 2019, giving 2019Q2.
        /// </summary>
        public static Period operator +(Period p, Int32 i)
        {
            i += p._period;
            // Carries whole years forward while the number is past the last sub-period of the
            // year.
            while (i > p.NbPeriodsPerYear())
            {
                i -= p.NbPeriodsPerYear();
                ++p._year;
            }
            if (p._type != PeriodType.eYear)
            {
                // Borrows years while the number is below 1. Example: 2018Q1 - 2 gives i = -1,
                // then i = 3 and year 2017, so 2017Q3.
                while (i < 1)
                {
                    i += p.NbPeriodsPerYear();
                    --p._year;
                }
            }
            else
            {
                // For years, period 0 plus i is the number of years to move. Example: 2018 - 2
                // skips the loop, since -2 is not above 1, and gives 2016.
                p._year += i;
                i = 0;
            }
            p._period = i;
            return new Period(p);
        }
        public static Period operator ++(Period p)
        {
            return p + 1;
        }
        public static Period operator -(Period p, Int32 i)
        {
            return p + (-i);
        }
        public static Period operator --(Period p)
        {
            return p + (-1);
        }
        public static Int32 operator -(Period p1, Period p2)
        {
            // Periods of different types give 0, which is the same result as for two equal
            // periods.
            if (p1._type != p2._type)
            {
                return 0;
            }
            // Counts sub-periods between them. Example: 2019Q2 - 2018Q3 = 1*4 + (2-3) = 3.
            return (p1._year - p2._year) * p1.NbPeriodsPerYear() + (p1._period - p2._period);
        }
        private Int32 EndDateYYYYMM()
        {
            // Encodes the end month as YYYYMM: 2018Q2 and 2018H1 both give 201806, and a year
            // gives 201812.
            return _year * 100 + ((_type == PeriodType.eYear) ? 12 : ((_type == PeriodType.eSemester) ? _period * 6 : _period * 3));
        }
        public static bool operator >(Period p1, Period p2)
        {
            Int32 d1 = p1.EndDateYYYYMM();
            Int32 d2 = p2.EndDateYYYYMM();
            // When two end months match, the period whose PeriodType has the smaller underlying
            // value counts as greater. Equal periods are neither greater nor smaller.
            if (d1 == d2)
            {
                return (int)p1._type < (int)p2._type;
            }
            return d1 > d2;
        }
        public static bool operator <(Period p1, Period p2)
        {
            Int32 d1 = p1.EndDateYYYYMM();
            Int32 d2 = p2.EndDateYYYYMM();
            // This is the mirror of operator >, with the same tie-break reversed.
            if (d1 == d2)
            {
                return (int)p1._type > (int)p2._type;
            }
            return d1 < d2;
        }
        public static bool operator >=(Period p1, Period p2)
        {
            return p1 == p2 || p1 > p2;
        }
        public static bool operator <=(Period p1, Period p2)
        {
            return p1 == p2 || p1 < p2;
        }

        /// <summary>
        /// Holds the raw parsed text, or the ToString result after SetBeginOf or SetEndOf.
        /// </summary>
        string _value;
        Int32 _year;
        /// <summary>
        /// 0 for a year type, and 1 up to NbPeriodsPerYear for semesters and quarters.
        /// </summary>
        Int32 _period;
        PeriodType _type;
    };

    class PeriodString {
        public string label { get; set; }
    }


    // Converter between PeriodType enum value and the bool radio button value
    [ValueConversion(typeof(PeriodType), typeof(bool))]
    class PeriodTypeConverter : System.Windows.Data.IValueConverter
    {
        /// <summary>
        /// Binds one radio button per enum value. ConverterParameter must be an actual PeriodType
        /// value, not a string, because `as` turns anything else into null.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            PeriodType? periodType = value as PeriodType?;
            PeriodType? refPeriodType = parameter as PeriodType?;
            return periodType == refPeriodType;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Only a checked button writes its parameter back. Unchecking returns
            // Binding.DoNothing so the source is not overwritten when another button in the group
            // takes over.
            return (value as bool?) == true ? (object)(parameter as PeriodType?) : Binding.DoNothing;
        }
    }

    // Converter between PeriodSlice enum value and the bool radio button value
    [ValueConversion(typeof(PeriodSlice), typeof(bool))]
    class PeriodSliceConverter : System.Windows.Data.IValueConverter
    {
        public object Convert(object value, Type targetType,
          object parameter, System.Globalization.CultureInfo culture)
        {
            // Works like PeriodTypeConverter but for PeriodSlice values and parameters.
            PeriodSlice? periodSlice = value as PeriodSlice?;
            PeriodSlice? refPeriodSlice = parameter as PeriodSlice?;
            return periodSlice == refPeriodSlice;
        }

        public object ConvertBack(object value, Type targetType,
          object parameter, System.Globalization.CultureInfo culture)
        {
            return (value as bool?) == true ? (object)(parameter as PeriodSlice?) : Binding.DoNothing;
        }
    }

    /// <summary>
    /// An interval given as a single-digit count plus a unit letter, for example 3M for three
    /// months or 1Q for one quarter.
    /// </summary>
    struct DateSlice
    {
        public Type type{get; set;}
        public Int32 nb{get; set;}

        public enum Type {
            Day,
            Month,
            Year,
            Quarter,
            Semester,
            Week
        }
        public DateSlice(string value)
        {
            // The zeroed struct makes both auto-properties definitely assigned before Set is
            // called, and leaves type Day with nb 0 if Set rejects the text.
            this = new DateSlice();
            Set(value);
        }
        public bool Set(string value)
        {
            // Any text that is not exactly two characters is rejected and leaves the fields
            // unchanged.
            if (value.Length != 2)
                return false;

            // The first character must be a digit. Convert.ToInt32 throws FormatException
            // otherwise, so the count is always 0 to 9.
            nb = Convert.ToInt32(new string(value[0], 1));
            switch (value[1]) {
                case 'D':
                    type = Type.Day;
                    break;
                case 'W':
                    type = Type.Week;
                    break;
                case 'M':
                    type = Type.Month;
                    break;
                case 'Q':
                    type = Type.Quarter;
                    break;
                case 'Y':
                    type = Type.Year;
                    break;
                default:
                    // Any letter other than D, W, M, Q or Y falls back to days.
                    type = Type.Day;
                    break;
            }
            return true;
        }
        public override bool Equals(object obj)
        {
            if (obj == null || GetType() != obj.GetType())
            {
                return false;
            }
            // Two slices are equal only when both unit and count match, so 7D and 1W are not
            // equal.
            return type == ((DateSlice)obj).type && nb == ((DateSlice)obj).nb;
        }
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
        public string AsString()
        {
            // Maps the unit back to the letter that Set accepts, falling back to D.
            char intervalabbr = type == Type.Day ? 'D'
                     : type == Type.Week ? 'W'
                     : type == Type.Month ? 'M'
                     : type == Type.Quarter ? 'Q'
                     : type == Type.Year ? 'Y'
                     : 'D';
            return $"{nb:D}{intervalabbr}";
        }
        public string description
        {
            get
            {
                switch (type)
                {
                    // Seven days are described as weekly.
                    case Type.Day: return nb != 7 ? "Daily" : "Weekly";
                    case Type.Week: return "Weekly";
                    case Type.Month: return "Monthly";
                    case Type.Quarter: return "Quarterly";
                    case Type.Year: return "Yearly";
                    default: return "";
                }
            }
        }
    }

    class DateHelper
    {
        /// <summary>
        /// Returns the Friday on or after the date and keeps its time of day. A Saturday moves 6
        /// days to the next Friday and a Sunday moves 5.
        /// </summary>
        public static DateTime EndOfWeek(DateTime date)
        {
            switch (date.DayOfWeek)
            {
                case DayOfWeek.Monday: return date.AddDays(4);
                case DayOfWeek.Tuesday: return date.AddDays(3);
                case DayOfWeek.Wednesday: return date.AddDays(2);
                case DayOfWeek.Thursday: return date.AddDays(1);
                case DayOfWeek.Friday: return date;
                case DayOfWeek.Saturday: return date.AddDays(6);
                case DayOfWeek.Sunday: return date.AddDays(5);
                default: return date;
            }
        }
        public static DateTime EndOfMonth(DateTime date)
        {
            // Builds a new date, so the time of day is dropped. February 2020 ends on the 29th.
            return new DateTime(date.Year, date.Month, DateTime.DaysInMonth(date.Year, date.Month));
        }
        public static DateTime EndOfYear(DateTime date)
        {
            return new DateTime(date.Year, 12, 31);
        }
        public static bool IsWeekEnd(DateTime date)
        {
            return date.DayOfWeek == DayOfWeek.Saturday || date.DayOfWeek == DayOfWeek.Sunday;
        }
        public static bool IsEndOfWeek(DateTime date)
        {
            // A working week here ends on Friday, matching EndOfWeek.
            return date.DayOfWeek == DayOfWeek.Friday;
        }
        public static bool IsEndOfMonth(DateTime date)
        {
            return date.Day == DateTime.DaysInMonth(date.Year, date.Month);
        }
        public static bool IsEndOfYear(DateTime date)
        {
            return date.Day == 31 && date.Month == 12;
        }
        /// <summary>
        /// Moves a weekend date back to the preceding Friday. Only weekends are checked; holidays
        /// are not.
        /// </summary>
        public static DateTime PrevWorkingDay(DateTime date)
        {
            switch (date.DayOfWeek)
            {
                case DayOfWeek.Sunday: return date.AddDays(-2);
                case DayOfWeek.Saturday: return date.AddDays(-1);
                default: return date;
            }
        }
        /// <summary>
        /// Moves a weekend date forward to the following Monday and returns weekdays unchanged.
        /// </summary>
        public static DateTime NextWorkingDay(DateTime date)
        {
            switch (date.DayOfWeek)
            {
                case DayOfWeek.Sunday: return date.AddDays(1);
                case DayOfWeek.Saturday: return date.AddDays(2);
                default: return date;
            }
        }
    }

}
