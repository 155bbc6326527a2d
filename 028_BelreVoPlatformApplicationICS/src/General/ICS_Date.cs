/*
 * Wraps one DateTime built from a date string, and converts it to text, to a day count from 1
 * January 1900, or to a whole-year gap against another instance. The constructor checks for a few
 * fixed tokens first. A string with exactly three slash-separated parts is read as a rolling
 * offset from now. Any other string is parsed exactly against the given format. All parse errors
 * come out as ArgumentException.
 */
using System;
using System.Diagnostics.Contracts;
using System.Globalization;
using BelreVo.Platform.Application.ICS.Core.Logging;

namespace BelreVo.Platform.Application.ICS.General
{
    public class ICS_Date
    {
        private DateTime _date;

        public ICS_Date(String alvatecDate, String format)
        {
            SetDate(alvatecDate, format);
        }

        private void SetDate(String alvatecDate, String format)
        {
            if (alvatecDate == "NOW")
            {
                _date = DateTime.Now;
            }
            else if (alvatecDate == "0CQ")
            {
                // Current quarter
                int month = (DateTime.Now.Month - 1) / 3 + 1;
                // The variable named month holds the quarter number (1 to 4), and quarter holds
                // that quarter's first month. In August, (8-1)/3+1 = 3 and 3*3-2 = 7, so the date
                // is 1 July minus one day, which is 30 June.
                int quarter = 3 * month - 2;
                _date = new DateTime(DateTime.Now.Year, quarter, 1).AddDays(-1);
            }
            else if (alvatecDate == "0CY")
            {
                // Current year
                _date = new DateTime(DateTime.Now.Year, 1, 1).AddDays(-1);
            }
            else if (alvatecDate == "0CM")
            {
                // Current month
                _date = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1).AddDays(-1);
            }
            else
            {
                // A string such as "1/-2/3" splits into three parts and is taken as months, days
                // and years added to now, in that order. Any other part count falls through to the
                // exact-format parse.
                String[] result = alvatecDate.Split(new Char[] { '/' });
                if (result.Length == 3)
                {  // rolling
                    try
                    {
                        int month = Convert.ToInt32(result[0]);
                        int days = Convert.ToInt32(result[1]);
                        int years = Convert.ToInt32(result[2]);
                        _date = DateTime.Now.AddMonths(month).AddDays(days).AddYears(years);
                    }
                    catch (Exception ex)
                    {
                        // Convert.ToInt32 failures are wrapped so that every parse error reaches
                        // the caller as ArgumentException.
                        throw new ArgumentException("error parsing date", ex);
                    }
                }
                else
                {
                    _date = new DateTime(1900, 1, 1);
                    try
                    {
                        this._date = DateTime.ParseExact(alvatecDate, format, DateTimeFormatInfo.InvariantInfo);
                    }
                    catch (Exception ex)
                    {
                        throw new ArgumentException("error parsing date", ex);
                    }
                }
            }
        }

        public override string ToString()
        {
            Contract.Ensures(Contract.Result<string>() != null);
            return this.ToString("MM-dd-yyyy");
        }

        public String ToString(String format)
        {
            return _date.ToString(format);
        }

        /// <summary>
        /// Counts whole days since 1900-01-01, so 1900-01-31 gives 30 and earlier dates give
        /// negative numbers.
        /// </summary>
        public Int64 toJulian()
        {
            DateTime origin = new DateTime(1900, 1, 1);
            TimeSpan span = _date.Subtract(origin);
            return span.Days;
        }

        public int yearDiff(ICS_Date other)
        {
            try
            {
                TimeSpan ts = DateTime.Compare(this._date, other._date) > 0 ? this._date.Subtract(other._date)
                : other._date.Subtract(this._date);
                // Integer division of the absolute day gap, so 729 days gives 1 and 730 gives 2;
                // leap days are not allowed for.
                return ts.Days / 365;
            }
            catch (Exception ex)
            {
                // A null other, for example, ends up here and makes the method return 0 instead of
                // throwing.
                AtlasLogger.Warn("Cannot calculate yearDiff", ex);
                return 0;
            }
        }
    }
}
