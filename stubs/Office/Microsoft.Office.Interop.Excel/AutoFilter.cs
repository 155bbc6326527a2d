// Stands in for Office (Excel): a worksheet's filter (Range.AutoFilter), its criteria per column, and the
// classes behind them. A filter hides the rows of its range, below the header, whose cells don't meet
// the criteria: a value ("=x" or "x", "<>x", ">n", "<n" ...), a list of values (xlFilterValues), or two
// joined by xlAnd or xlOr.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    /// <summary>
    /// Filters a worksheet's range: AutoFilterClass keeps one FilterClass per column of the range,
    /// and Set or ShowAllData run Apply again. Apply keeps a row below the header only when every
    /// column's filter passes that row's cell constant, adding the other rows to the sheet's
    /// HiddenRows and removing kept ones from it.
    /// </summary>
    [ComImport, Guid("01D945C5-6A77-4BEC-A77D-808D2299BB2A")]
    public interface AutoFilter
    {
        Range Range { get; }
        Filters Filters { get; }

        /// <summary>Clears every column's criteria and shows all rows; the filter stays on.</summary>
        void ShowAllData();
    }

    [ComImport, Guid("2A04CF43-6D79-4FAE-A013-5FE23173CE31")]
    public interface Filters : IEnumerable
    {
        int Count { get; }

        /// <summary>The criteria of a column of the filter's range, by its 1-based position.</summary>
        [IndexerName("_Default")]
        Filter this[int Index] { get; }
    }

    [ComImport, Guid("B4D6407B-B8AC-41CA-9FED-F0354B4BFD53")]
    public interface Filter
    {
        bool On { get; }
        dynamic Criteria1 { get; }
        dynamic Criteria2 { get; }
        XlAutoFilterOperator Operator { get; }
    }

    public class FilterClass : Filter
    {
        public bool On { get; internal set; }
        public dynamic Criteria1 { get; internal set; }
        public dynamic Criteria2 { get; internal set; }
        public XlAutoFilterOperator Operator { get; internal set; } = XlAutoFilterOperator.xlAnd;

        internal bool Keeps(object value)
        {
            if (!On)
                return true;
            string text = Convert.ToString(value, CultureInfo.InvariantCulture) ?? "";
            if (Operator == XlAutoFilterOperator.xlFilterValues)
                return ((IEnumerable)Criteria1).Cast<object>().Any(item => Meets(value, text, "=" + item));
            bool first = Meets(value, text, Convert.ToString(Criteria1, CultureInfo.InvariantCulture));
            if (Criteria2 == null)
                return first;
            bool second = Meets(value, text, Convert.ToString(Criteria2, CultureInfo.InvariantCulture));
            return Operator == XlAutoFilterOperator.xlOr ? first || second : first && second;
        }

        private static bool Meets(object value, string text, string criterion)
        {
            foreach (var op in new[] { "<>", ">=", "<=", "=", ">", "<" })
            {
                if (!criterion.StartsWith(op))
                    continue;
                string operand = criterion.Substring(op.Length);
                if (value is double number && double.TryParse(operand, NumberStyles.Float, CultureInfo.InvariantCulture, out double bound))
                {
                    switch (op)
                    {
                        case "<>": return number != bound;
                        case ">=": return number >= bound;
                        case "<=": return number <= bound;
                        case "=": return number == bound;
                        case ">": return number > bound;
                        default: return number < bound;
                    }
                }
                // Text is matched whole, ignoring case, so * and ? match only themselves, and > or
                // < on text keep no row, unlike Excel, which applies wildcards and compares text
                // in order.
                bool equal = string.Equals(text, operand, StringComparison.OrdinalIgnoreCase);
                return op == "<>" ? !equal : op == "=" && equal;
            }
            return string.Equals(text, criterion, StringComparison.OrdinalIgnoreCase);
        }
    }

    public class AutoFilterClass : AutoFilter, Filters
    {
        private readonly RangeClass _range;
        private readonly List<FilterClass> _filters;

        internal AutoFilterClass(RangeClass range)
        {
            _range = range;
            _filters = Enumerable.Range(0, range.Column2 - range.Column1 + 1).Select(_ => new FilterClass()).ToList();
        }

        public Range Range => _range;
        public Filters Filters => this;
        public int Count => _filters.Count;

        [IndexerName("_Default")]
        public Filter this[int Index] => Index >= 1 && Index <= _filters.Count ? _filters[Index - 1] : throw A1.Error("No filter " + Index + ".");

        public IEnumerator GetEnumerator() => _filters.ToArray().GetEnumerator();

        public void ShowAllData()
        {
            foreach (var filter in _filters)
            {
                filter.On = false;
                filter.Criteria1 = null;
                filter.Criteria2 = null;
            }
            Apply();
        }

        /// <summary>Sets a column's criteria (none: the column's filter is cleared) and filters the rows again.</summary>
        internal void Set(int field, object criteria1, XlAutoFilterOperator op, object criteria2)
        {
            var filter = (FilterClass)this[field];
            filter.On = criteria1 != null;
            filter.Criteria1 = criteria1;
            filter.Criteria2 = criteria2;
            filter.Operator = op;
            Apply();
        }

        internal void Apply()
        {
            for (int row = _range.Row1 + 1; row <= _range.Row2; row++)
            {
                bool keep = true;
                for (int i = 0; i < _filters.Count && keep; i++)
                    keep = _filters[i].Keeps(_range.Sheet.Peek(row, _range.Column1 + i).Constant);
                if (keep)
                    _range.Sheet.HiddenRows.Remove(row);
                else
                    _range.Sheet.HiddenRows.Add(row);
            }
        }

        /// <summary>Removes the filter and shows the rows it hid.</summary>
        internal void Remove()
        {
            for (int row = _range.Row1 + 1; row <= _range.Row2; row++)
                _range.Sheet.HiddenRows.Remove(row);
            _range.Sheet.Filter = null;
        }
    }
}
