// Stand-in for the formula service's audit of an output (FuelSecure's detail_tab_master), which
// the sidebar's detail pane shows. The output's FQL formula is split into its terms: codes (a
// name, with its arguments), numbers, operators and parentheses. Each code is evaluated for the
// output's symbol by the formula service's stand-in (FQLDLL, stubs/data/fql) and each code and
// number becomes a part of the breakdown: its operator and the code's description (the formula
// library, FuelSecure/formulas.json), its value in the output's cell (a result of several rows
// gives the row of the cell's array offset, a single value every cell). The whole value is the
// parts' arithmetic; it is NA ("-") when a part has no number, with the first failure as the NA
// reason. The date is that of the first time series code's value (MM/dd/yyyy), the company the
// symbol's name (FWC_SEC_NAME), the source the codes' first sources. FormulaData is the
// formula's text in segments, each name on its own (with its definition where the library knows
// it) and the text between them. A formula that names no code of the library has no audit.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text;
using BelreVo.Interop.FQLDLL;
using Newtonsoft.Json.Linq;

namespace BelreVo.Interop.DataService
{
    internal static class FormulaAudit
    {
        private const string NotAvailable = "-";

        /// <summary>A piece of the formula's text: a name (with its arguments), a number, or what stands between them.</summary>
        private class Piece
        {
            public string Text;
            public string Name;
            public bool IsTerm;
            public string Operator = "";
            public JObject Formula;
            public IResult Result;
        }

        /// <summary>The answer to detail_tab_master: {FormulaData, AuditData}.</summary>
        public static JObject Detail(List<JObject> library, JObject args)
        {
            var formula = (string)args["Formula"] ?? "";
            var symbol = (string)args["Symbol"] ?? "";
            var row = (int?)args["ArrayRowOffset"] ?? 0;
            var column = (int?)args["ArrayColumnOffset"] ?? 0;

            var pieces = Split(formula);
            var terms = pieces.Where(p => p.IsTerm).ToList();
            foreach (var term in terms.Where(t => t.Name != null))
                term.Formula = library.FirstOrDefault(f => FuelService.Named(f, term.Name));
            var codes = terms.Where(t => t.Formula != null).ToList();
            if (codes.Count == 0)
                return new JObject { { "FormulaData", null }, { "AuditData", null } };

            var client = new Client();
            var request = new RequestListClass();
            foreach (var code in codes)
                request.Add(symbol, code.Text.Contains("(") ? code.Text : code.Text + "()");
            var response = client.Fetch(request);
            for (int i = 0; i < codes.Count; i++)
                codes[i].Result = response.get_Item(i);

            var parts = new JArray();
            var expression = new StringBuilder();
            string naReason = null;
            foreach (var piece in pieces)
            {
                if (!piece.IsTerm)
                {
                    expression.Append(piece.Text);
                    continue;
                }
                string value;
                if (piece.Name == null)
                    value = piece.Text;
                else if (piece.Result == null)
                {
                    value = NotAvailable;
                    naReason = naReason ?? "Unknown formula: " + piece.Name;
                }
                else
                {
                    value = CellValue(piece.Result, row, column);
                    if (value == NotAvailable)
                        naReason = naReason ?? (piece.Result.Status == ResultStatus.resultStatusGood ? "No value for this cell" : piece.Result.Message);
                }
                expression.Append(Number(value) ? value : "x");
                parts.Add(new JObject
                {
                    { "Level", 0 },
                    { "AuditLabel", (piece.Operator + " " + (piece.Formula != null ? (string)piece.Formula["Description"] : piece.Text)).Trim() },
                    { "Value", value },
                    { "FqlFormula", piece.Formula != null ? (string)piece.Formula["Name"] : null },
                    { "FqlFormulaWithArgs", piece.Name != null ? piece.Text : null },
                });
            }

            var whole = terms.Count == 1 && pieces.All(p => p.IsTerm || p.Text.Trim().Length == 0) ? (string)parts[0]["Value"] : Compute(expression.ToString());
            if (whole != NotAvailable)
                naReason = null;
            else if (naReason == null)
                naReason = "The formula's parts give no number";
            var audit = new JObject
            {
                { "CompanyName", Evaluate(client, symbol, "FWC_SEC_NAME()") },
                { "Symbol", symbol },
                { "Formula", string.IsNullOrEmpty((string)args["FormulaForDisplay"]) ? formula : (string)args["FormulaForDisplay"] },
                { "Value", whole },
                { "OriginalValue", whole },
                { "Date", Date(client, symbol, codes, row) },
                { "Source", string.Join(", ", codes.Select(c => (string)c.Formula["Sources"]?.FirstOrDefault()).Where(s => s != null).Distinct()) },
                { "HasDataItemSection", true },
                { "NaReasonWarningMessage", naReason },
                { "Parts", parts },
                { "Operators", new JArray(terms.Select(t => t.Operator).Where(o => o.Length > 0).Distinct()) },
            };
            return new JObject { { "FormulaData", Segments(pieces) }, { "AuditData", audit } };
        }

        /// <summary>
        /// Splits the formula into its pieces, in order (their texts make the formula): names with
        /// their arguments in parentheses, numbers, and each other character; a name or number
        /// takes the operator written before it since the one before.
        /// </summary>
        private static List<Piece> Split(string formula)
        {
            var pieces = new List<Piece>();
            var pendingOperator = "";
            int i = 0;
            while (i < formula.Length)
            {
                int start = i;
                var c = formula[i];
                var piece = new Piece();
                if (char.IsLetter(c) || c == '_')
                {
                    while (i < formula.Length && (char.IsLetterOrDigit(formula[i]) || formula[i] == '_'))
                        i++;
                    piece.Name = formula.Substring(start, i - start).ToUpperInvariant();
                    int depth = 0;
                    for (int j = i; j < formula.Length && (j == i ? formula[j] == '(' : depth > 0); j++)
                    {
                        depth += formula[j] == '(' ? 1 : formula[j] == ')' ? -1 : 0;
                        if (depth == 0)
                            i = j + 1;
                    }
                    piece.IsTerm = true;
                }
                else if (char.IsDigit(c) || c == '.')
                {
                    while (i < formula.Length && (char.IsDigit(formula[i]) || formula[i] == '.'))
                        i++;
                    piece.IsTerm = true;
                }
                else
                {
                    i++;
                    if ("+-*/".IndexOf(c) >= 0)
                        pendingOperator = c.ToString();
                }

                piece.Text = formula.Substring(start, i - start);
                if (piece.IsTerm)
                {
                    piece.Operator = pendingOperator;
                    pendingOperator = "";
                }
                pieces.Add(piece);
            }
            return pieces;
        }

        /// <summary>The value of the output's cell: the offset's row of several, the one row of one.</summary>
        private static string CellValue(IResult result, int row, int column)
        {
            if (result.Status != ResultStatus.resultStatusGood || result.Count == 0)
                return NotAvailable;
            var line = result.Count == 1 ? result[0] : row < result.Count ? result[row] : null;
            if (line == null)
                return NotAvailable;
            var value = line[line.Count == 1 ? 0 : Math.Min(column, line.Count - 1)];
            return value is double ? ((double)value).ToString("R", CultureInfo.InvariantCulture) : Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        private static bool Number(string value)
        {
            double number;
            return double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out number);
        }

        /// <summary>The arithmetic of the parts' values (System.Data's expressions); NA when a part has none.</summary>
        private static string Compute(string expression)
        {
            try
            {
                var value = Convert.ToDouble(new DataTable().Compute(expression, null), CultureInfo.InvariantCulture);
                return double.IsNaN(value) || double.IsInfinity(value) ? NotAvailable : value.ToString("R", CultureInfo.InvariantCulture);
            }
            catch (Exception)
            {
                return NotAvailable;
            }
        }

        private static string Evaluate(Client client, string symbol, string formula)
        {
            var request = new RequestListClass();
            request.Add(symbol, formula);
            var result = client.Fetch(request).get_Item(0);
            return result.Status == ResultStatus.resultStatusGood && result.Count > 0 ? Convert.ToString(result[0][0], CultureInfo.InvariantCulture) : null;
        }

        /// <summary>The date of the first time series code's value in the output's cell.</summary>
        private static string Date(Client client, string symbol, List<Piece> codes, int row)
        {
            var series = codes.FirstOrDefault(c => c.Formula["Frequency"] != null && c.Result.Status == ResultStatus.resultStatusGood);
            if (series == null)
                return null;
            var open = series.Text.IndexOf('(');
            var request = new RequestListClass();
            request.Add(symbol, "DATE_YYYYMMDD" + (open < 0 ? "()" : series.Text.Substring(open)));
            DateTime date;
            return DateTime.TryParseExact(CellValue(client.Fetch(request).get_Item(0), row, 0), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out date)
                ? date.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) : null;
        }

        /// <summary>
        /// The formula's text in segments: each name on its own, with the library's definition
        /// where it has one, and the text between the names.
        /// </summary>
        private static JArray Segments(List<Piece> pieces)
        {
            var segments = new JArray();
            var between = new StringBuilder();
            foreach (var piece in pieces)
            {
                if (piece.Name == null)
                {
                    between.Append(piece.Text);
                    continue;
                }
                if (between.Length > 0)
                    segments.Add(new JObject { { "Name", between.ToString() }, { "HasInfo", false } });
                between.Clear();
                segments.Add(piece.Formula == null
                    ? new JObject { { "Name", piece.Name }, { "HasInfo", false } }
                    : new JObject
                    {
                        { "Name", (string)piece.Formula["Name"] },
                        { "Description", piece.Formula["Description"] },
                        { "FullDescription", piece.Formula["Description"] },
                        { "HasInfo", true },
                        { "DescriptionSegments", piece.Formula["DescriptionSegments"] },
                    });
                var open = piece.Text.IndexOf('(');
                if (open >= 0)
                    between.Append(piece.Text.Substring(open));
            }
            if (between.Length > 0)
                segments.Add(new JObject { { "Name", between.ToString() }, { "HasInfo", false } });
            return segments;
        }
    }
}
