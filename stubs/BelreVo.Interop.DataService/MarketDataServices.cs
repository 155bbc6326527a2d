// Stand-in for the maker's market data services behind the data service: the snapshot service
// (DFSnapshot), tick history (TickHistory) and the charting service (TS: "chart" bars and
// "market_hours"). The answers are computed from the trades in stubs/data/DataService/ticks/TICKER.csv
// (DATE, TIME in exchange time, PRICE, VOLUME, OFF_HOUR) and the exchange of each ticker in
// ticks/markets.csv; an unknown ticker gets the services' "not found" answer.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.Interop.DataService
{
    internal static class MarketDataServices
    {
        private static readonly CultureInfo Invariant = CultureInfo.InvariantCulture;

        public static bool TryAnswer(string dataDirectory, string serviceName, string path, IDictionary<string, string> parameters, out string body)
        {
            var ticks = Path.Combine(dataDirectory, "ticks");
            var query = new Dictionary<string, string>(parameters, StringComparer.OrdinalIgnoreCase);
            var route = path ?? string.Empty;
            var questionMark = route.IndexOf('?');
            if (questionMark >= 0)
            {
                foreach (var pair in route.Substring(questionMark + 1).Split('&').Where(p => p.Contains("=")))
                    query[pair.Substring(0, pair.IndexOf('='))] = Uri.UnescapeDataString(pair.Substring(pair.IndexOf('=') + 1));
                route = route.Substring(0, questionMark);
            }

            switch (serviceName)
            {
                case "DFSnapshot":
                    body = Snapshot(ticks, Get(query, "Ids"), Get(query, "Fields"));
                    return true;
                case "TickHistory":
                    body = TimeSales(ticks, Get(query, "Id"), Get(query, "Interval"), query, false);
                    return true;
                case "TS" when route == "chart":
                    body = TimeSales(ticks, Get(query, "sym"), Get(query, "bin"), query, true);
                    return true;
                case "TS" when route == "market_hours":
                    body = MarketHours(ticks, Get(query, "symbol"));
                    return true;
                default:
                    body = null;
                    return false;
            }
        }

        private static string Get(IDictionary<string, string> query, string name)
        {
            string value;
            return query.TryGetValue(name, out value) ? value : string.Empty;
        }

        private static string Snapshot(string ticks, string ids, string fields)
        {
            var symbols = ids.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            var requested = fields.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            var answer = new JObject
            {
                { "Error", new JArray(0, string.Empty) },
                { "Requested Fields", fields },
                { "Requested Symbols", ids }
            };
            foreach (var symbol in symbols)
            {
                var market = Market.Load(ticks, symbol);
                var values = market == null ? new Dictionary<string, string>() : market.SnapshotValues();
                var rdm = new JObject();
                foreach (var field in requested)
                {
                    string value;
                    rdm[field] = values.TryGetValue(field, out value) ? value : string.Empty;
                }
                answer[symbol] = new JObject
                {
                    { "Stale", market == null ? "Symbol not found" : string.Empty },
                    { "Fields", new JObject { { "RDM", rdm } } }
                };
            }
            return answer.ToString(Formatting.None);
        }

        private static string MarketHours(string ticks, string symbol)
        {
            var market = Market.Load(ticks, symbol);
            var hours = market == null
                ? new JObject { { "Error", 1 } }
                : new JObject { { "Error", 0 }, { "market_open", market.Open }, { "market_close", market.Close } };
            return new JObject { { symbol, hours } }.ToString(Formatting.None);
        }

        /// <summary>
        /// Bars of the trades between the start and end dates and times (exchange time), one per
        /// interval (S, M or H, e.g. 5M or PT5M; an interval of 0 keeps each trade), labelled by
        /// the interval's start. Off-hour trades count only when OH is 1.
        /// </summary>
        private static string TimeSales(string ticks, string symbol, string interval, IDictionary<string, string> query, bool charting)
        {
            var market = Market.Load(ticks, symbol);
            var fields = Get(query, charting ? "ds" : "Fields").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries).ToList();
            if (fields.Count == 0)
                fields = new List<string> { "LAST_DATE_1", "LAST_TIME_1", "LAST_1" };

            var rows = new List<List<object>>();
            if (market != null)
            {
                var from = DateAndTime(Get(query, "sd"), Get(query, "st"), DateTime.MinValue);
                var to = DateAndTime(Get(query, "ed"), Get(query, "et"), DateTime.MaxValue);
                var withOffHour = Get(query, "OH") == "1";
                var trades = market.Trades.Where(t => t.Time >= from && t.Time <= to && (withOffHour || !t.OffHour)).ToList();
                var bars = trades.GroupBy(t => BarStart(t.Time, ParseInterval(interval))).ToList();
                foreach (var bar in bars)
                    rows.Add(fields.Select(f => market.BarValue(f, bar.Key, bar.ToList())).ToList());
                if (Get(query, "date_sorting") == "descending")
                    rows.Reverse();
                int count;
                if (int.TryParse(Get(query, charting ? "cnt" : "count"), out count))
                    rows = rows.Take(count).ToList();
            }

            var answer = new JObject
            {
                { "Error Code", market == null ? 1 : 0 },
                { "Error Description", market == null ? "Symbol not found" : string.Empty },
                { charting ? "symbol" : "Key", symbol },
                { charting ? "fields" : "Field Names", new JArray(fields) },
                { charting ? "data" : "Values", JArray.FromObject(rows) }
            };
            return answer.ToString(Formatting.None);
        }

        private static DateTime DateAndTime(string date, string time, DateTime whenMissing)
        {
            DateTime day;
            if (!DateTime.TryParseExact(date, "yyyyMMdd", Invariant, DateTimeStyles.None, out day))
                return whenMissing;
            int hhmmss;
            return int.TryParse(time, out hhmmss)
                ? day.Add(new TimeSpan(hhmmss / 10000, hhmmss / 100 % 100, hhmmss % 100))
                : whenMissing == DateTime.MinValue ? day : day.AddDays(1).AddTicks(-1);
        }

        private static TimeSpan ParseInterval(string interval)
        {
            var spec = (interval ?? string.Empty).ToUpperInvariant();
            if (spec.StartsWith("PT"))
                spec = spec.Substring(2);
            int amount;
            if (spec.Length < 2 || !int.TryParse(spec.Substring(0, spec.Length - 1), out amount) || amount <= 0)
                return TimeSpan.Zero;
            switch (spec[spec.Length - 1])
            {
                case 'S': return TimeSpan.FromSeconds(amount);
                case 'M': return TimeSpan.FromMinutes(amount);
                case 'H': return TimeSpan.FromHours(amount);
                default: return TimeSpan.Zero;
            }
        }

        private static DateTime BarStart(DateTime time, TimeSpan interval)
        {
            return interval == TimeSpan.Zero ? time : time.Date.AddTicks((time - time.Date).Ticks / interval.Ticks * interval.Ticks);
        }

        private class Trade
        {
            public DateTime Time;
            public double Price;
            public long Volume;
            public bool OffHour;
        }

        private class Market
        {
            public string Symbol;
            public string Open;
            public string Close;
            public int GmtOffset;
            public string Currency;
            public List<Trade> Trades;

            public static Market Load(string directory, string symbol)
            {
                var markets = Path.Combine(directory, "markets.csv");
                var file = Path.Combine(directory, symbol + ".csv");
                if (string.IsNullOrEmpty(symbol) || !File.Exists(markets) || !File.Exists(file))
                    return null;
                var exchange = File.ReadAllLines(markets).Skip(1).Select(l => l.Split(',')).FirstOrDefault(c => c[0] == symbol);
                if (exchange == null)
                    return null;
                return new Market
                {
                    Symbol = symbol,
                    Open = exchange[1],
                    Close = exchange[2],
                    GmtOffset = int.Parse(exchange[3], Invariant),
                    Currency = exchange[4],
                    Trades = File.ReadAllLines(file).Skip(1).Where(l => l.Trim().Length > 0).Select(l => l.Split(',')).Select(c => new Trade
                    {
                        Time = DateTime.ParseExact(c[0] + c[1], "yyyyMMddHHmmss", Invariant),
                        Price = double.Parse(c[2], Invariant),
                        Volume = long.Parse(c[3], Invariant),
                        OffHour = c[4] == "1"
                    }).OrderBy(t => t.Time).ToList()
                };
            }

            public object BarValue(string field, DateTime start, List<Trade> bar)
            {
                var dayVolume = Trades.Where(t => t.Time.Date == start.Date && t.Time <= bar.Last().Time).Sum(t => t.Volume);
                switch (field)
                {
                    case "LAST_DATE_1": return int.Parse(start.ToString("yyyyMMdd", Invariant));
                    case "LAST_TIME_1":
                    case "TSTAMP": return int.Parse(start.ToString("HHmmss", Invariant));
                    case "LAST_1": return bar.Last().Price;
                    case "OPEN_1": return bar.First().Price;
                    case "HIGH_1": return bar.Max(t => t.Price);
                    case "LOW_1": return bar.Min(t => t.Price);
                    case "LAST_VOL_1": return bar.Sum(t => t.Volume);
                    case "CUM_VOL": return dayVolume;
                    case "IS_OFF_HOUR": return bar.All(t => t.OffHour) ? "1" : "0";
                    case "GMT_OFFSET": return GmtOffset;
                    default: return null;
                }
            }

            /// <summary>
            /// The latest quote: last regular trade, its session, the previous session's close and
            /// the off-hour trades after it.
            /// </summary>
            public Dictionary<string, string> SnapshotValues()
            {
                var values = new Dictionary<string, string>
                {
                    { "SYMBOL", Symbol },
                    { "GMT_OFFSET", GmtOffset.ToString(Invariant) },
                    { "PRICE_CURRENCY", Currency }
                };
                var regular = Trades.Where(t => !t.OffHour).ToList();
                if (regular.Count == 0)
                    return values;

                var last = regular.Last();
                var session = regular.Where(t => t.Time.Date == last.Time.Date).ToList();
                values["LAST_1"] = Number(last.Price);
                values["LAST_DATE_1"] = last.Time.ToString("yyyyMMdd", Invariant);
                values["LAST_TIME_1"] = last.Time.ToString("HHmmss", Invariant) + "000";
                values["TSTAMP"] = last.Time.ToString("HHmmss", Invariant);
                values["LAST_VOL_1"] = last.Volume.ToString(Invariant);
                values["OPEN_1"] = Number(session.First().Price);
                values["HIGH_1"] = Number(session.Max(t => t.Price));
                values["LOW_1"] = Number(session.Min(t => t.Price));
                values["CUM_VOL"] = session.Sum(t => t.Volume).ToString(Invariant);

                var previous = regular.LastOrDefault(t => t.Time.Date < last.Time.Date);
                if (previous != null)
                {
                    values["PREV_CLOSE"] = Number(previous.Price);
                    values["LAST_CHG"] = Number(last.Price - previous.Price);
                }

                var offHour = Trades.LastOrDefault(t => t.OffHour && t.Time > last.Time);
                if (offHour != null)
                {
                    values["LAST_UNOFF_1"] = Number(offHour.Price);
                    values["LAST_UNOFF_DATE_1"] = offHour.Time.ToString("yyyyMMdd", Invariant);
                    values["LAST_UNOFF_TIME_1"] = offHour.Time.ToString("HHmmss", Invariant) + "000";
                    values["LAST_UNOFF_VOL_1"] = offHour.Volume.ToString(Invariant);
                    values["LAST_UNOFF_CHG"] = Number(offHour.Price - last.Price);
                }
                return values;
            }

            private static string Number(double value)
            {
                return Math.Round(value, 4).ToString(Invariant);
            }
        }
    }
}
