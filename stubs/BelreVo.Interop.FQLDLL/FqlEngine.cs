// Stand-in for the maker's FQL formula server. Each ticker has a file stubs/data/fql/TICKER.csv
// whose first column is DATE (yyyyMMdd) and whose other columns are the formula names it serves.
// A formula NAME(start, end, frequency) returns that column between the two dates, one value per
// period of the frequency (D, W, M, Q, Y: the last row of each period; the calendar and fiscal
// quarters and years CQ, FQ, CY, FY are the calendar ones); NAME() returns the latest
// value. Items of a ticker that have no history (its name, its exchange's offset from GMT in
// milliseconds) are the columns of stubs/data/fql/identifiers.csv, one row per ticker, and NAME()
// returns them. DATE_YYYYMMDD(start, end, frequency) returns the dates of those rows;
// GET_FQL_ARRAY(TICKER_LIST("A B"), "FORMULA") returns the formula's value for each ticker of the list. Dates are yyyyMMdd,
// 0 (the latest date), NOW, or an offset from the latest date such as -1Y, -6M, -2W or -10D.
// Session commands (PSETCAL, SFL2_RELOAD, SET_DATE_POLICY) are accepted. Statements are separated
// by ';' and the last one gives the result. Anything else is a failed result.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace BelreVo.Interop.FQLDLL
{
    internal class FqlEngine
    {
        private static readonly HashSet<string> SessionCommands = new HashSet<string> { "PSETCAL", "SFL2_RELOAD", "SET_DATE_POLICY" };

        private readonly string _dataDirectory;

        public FqlEngine(string dataDirectory)
        {
            _dataDirectory = dataDirectory;
        }

        public IResult Evaluate(string ticker, string formula)
        {
            var statements = (formula ?? string.Empty).Split(';').Select(s => s.Trim()).Where(s => s.Length > 0).ToList();
            if (statements.Count == 0)
            {
                return Failed("Empty formula");
            }

            IResult result = null;
            foreach (var statement in statements)
            {
                result = EvaluateStatement(ticker, statement);
                if (result.Status == ResultStatus.resultStatusFailed)
                {
                    return result;
                }
            }
            return result;
        }

        private IResult EvaluateStatement(string ticker, string statement)
        {
            var open = statement.IndexOf('(');
            if (open <= 0 || !statement.EndsWith(")"))
            {
                return Failed("Not a formula: " + statement);
            }

            var name = statement.Substring(0, open).Trim().ToUpperInvariant();
            var args = statement.Substring(open + 1, statement.Length - open - 2).Split(',').Select(a => a.Trim().Trim('\'')).ToList();
            if (name == "GET_FQL_ARRAY" && args.Count == 2 && args[0].StartsWith("TICKER_LIST(", StringComparison.OrdinalIgnoreCase))
            {
                return TickerListArray(args[0].Substring("TICKER_LIST(".Length).TrimEnd(')').Trim('"'), args[1].Trim('"'));
            }
            if (SessionCommands.Contains(name))
            {
                return new Result(ResultStatus.resultStatusGood, string.Empty, new[] { new Row(0) });
            }

            object item;
            if (args.All(a => a.Length == 0) && TryGetIdentifierItem(ticker, name, out item))
            {
                return new Result(ResultStatus.resultStatusGood, string.Empty, new[] { new Row(item) });
            }

            var table = TickerTable.Load(_dataDirectory, ticker);
            if (table == null)
            {
                return Failed("Unknown identifier: " + ticker);
            }

            var isDate = name == "DATE_YYYYMMDD";
            if (!isDate && !table.Columns.Contains(name))
            {
                return Failed("Unknown formula: " + name);
            }

            var rows = table.Rows;
            if (args.All(a => a.Length == 0))
            {
                rows = rows.Skip(rows.Count - 1).ToList();
            }
            else
            {
                var latest = rows[rows.Count - 1].Date;
                var start = ResolveDate(args.ElementAtOrDefault(0), latest, rows[0].Date);
                var end = ResolveDate(args.ElementAtOrDefault(1), latest, latest);
                rows = Resample(rows.Where(r => r.Date >= start && r.Date <= end).ToList(), args.ElementAtOrDefault(2));
            }

            return new Result(ResultStatus.resultStatusGood, string.Empty,
                rows.Select(r => new Row(isDate ? (object)int.Parse(r.Date.ToString("yyyyMMdd", CultureInfo.InvariantCulture)) : r.Values[name])));
        }

        /// <summary>
        /// GET_FQL_ARRAY(TICKER_LIST("A B ..."), "FORMULA"): the formula's last value for each ticker
        /// of the list, a row each, in order; a ticker whose formula fails gives an empty value.
        /// </summary>
        private IResult TickerListArray(string tickers, string formula)
        {
            var rows = tickers.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).Select(t =>
            {
                var result = EvaluateStatement(t, formula);
                var last = result.Status == ResultStatus.resultStatusGood ? result.Cast<IRow>().LastOrDefault() : null;
                return (IRow)new Row(last == null ? string.Empty : last[last.Count - 1]);
            }).ToList();
            return new Result(ResultStatus.resultStatusGood, string.Empty, rows);
        }

        private bool TryGetIdentifierItem(string ticker, string name, out object item)
        {
            item = null;
            var path = Path.Combine(_dataDirectory, "identifiers.csv");
            if (string.IsNullOrEmpty(ticker) || !File.Exists(path))
            {
                return false;
            }

            var lines = File.ReadAllLines(path).Where(l => l.Trim().Length > 0).Select(l => l.Split(',')).ToList();
            var column = Array.FindIndex(lines[0], h => h.Trim().ToUpperInvariant() == name);
            var row = lines.Skip(1).FirstOrDefault(cells => string.Equals(cells[0].Trim(), ticker, StringComparison.OrdinalIgnoreCase));
            if (column <= 0 || row == null)
            {
                return false;
            }

            double number;
            var cell = row[column].Trim();
            item = double.TryParse(cell, NumberStyles.Float, CultureInfo.InvariantCulture, out number) ? (object)number : cell;
            return true;
        }

        private static DateTime ResolveDate(string arg, DateTime latest, DateTime whenEmpty)
        {
            if (string.IsNullOrEmpty(arg))
            {
                return whenEmpty;
            }
            if (arg == "0" || arg == "NOW")
            {
                return latest;
            }

            DateTime absolute;
            if (DateTime.TryParseExact(arg, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out absolute))
            {
                return absolute;
            }

            int amount;
            if (arg.Length >= 2 && int.TryParse(arg.Substring(0, arg.Length - 1), NumberStyles.AllowLeadingSign, CultureInfo.InvariantCulture, out amount))
            {
                switch (char.ToUpperInvariant(arg[arg.Length - 1]))
                {
                    case 'D': return latest.AddDays(amount);
                    case 'W': return latest.AddDays(7 * amount);
                    case 'M': return latest.AddMonths(amount);
                    case 'Q': return latest.AddMonths(3 * amount);
                    case 'Y': return latest.AddYears(amount);
                }
            }
            throw new FormatException("Bad date: " + arg);
        }

        private static List<TickerRow> Resample(List<TickerRow> rows, string frequency)
        {
            Func<DateTime, int> period;
            switch ((frequency ?? string.Empty).ToUpperInvariant())
            {
                case "W": period = d => (int)(d - new DateTime(1900, 1, 1)).TotalDays / 7; break;
                case "M": period = d => d.Year * 12 + d.Month; break;
                case "Q":
                case "CQ":
                case "FQ": period = d => d.Year * 4 + (d.Month - 1) / 3; break;
                case "Y":
                case "CY":
                case "FY": period = d => d.Year; break;
                default: return rows;
            }
            return rows.GroupBy(r => period(r.Date)).Select(g => g.Last()).ToList();
        }

        private static IResult Failed(string message)
        {
            return new Result(ResultStatus.resultStatusFailed, message, Enumerable.Empty<IRow>());
        }

        private class TickerRow
        {
            public DateTime Date;
            public Dictionary<string, object> Values;
        }

        private class TickerTable
        {
            public HashSet<string> Columns;
            public List<TickerRow> Rows;

            public static TickerTable Load(string directory, string ticker)
            {
                var path = Path.Combine(directory, (ticker ?? string.Empty).ToUpperInvariant() + ".csv");
                if (string.IsNullOrEmpty(ticker) || !File.Exists(path))
                {
                    return null;
                }

                var lines = File.ReadAllLines(path).Where(l => l.Trim().Length > 0).ToList();
                var header = lines[0].Split(',').Select(h => h.Trim().ToUpperInvariant()).ToArray();
                var rows = new List<TickerRow>();
                foreach (var line in lines.Skip(1))
                {
                    var cells = line.Split(',');
                    var row = new TickerRow
                    {
                        Date = DateTime.ParseExact(cells[0].Trim(), "yyyyMMdd", CultureInfo.InvariantCulture),
                        Values = new Dictionary<string, object>()
                    };
                    for (var i = 1; i < header.Length; i++)
                    {
                        double number;
                        var cell = cells[i].Trim();
                        row.Values[header[i]] = double.TryParse(cell, NumberStyles.Float, CultureInfo.InvariantCulture, out number) ? (object)number : cell;
                    }
                    rows.Add(row);
                }

                return rows.Count == 0 ? null : new TickerTable { Columns = new HashSet<string>(header.Skip(1)), Rows = rows.OrderBy(r => r.Date).ToList() };
            }
        }
    }
}
