// Stands in for Office (Excel): the worksheet functions that add-ins register (as an XLL does when
// Excel loads it), and their calculation. A cell whose formula is one call of a registered function,
// =NAME(arg,...), its arguments text, numbers, TRUE, FALSE or references, is calculated by calling the
// function with their values (CallFunction: Excel's Caller is the cell, the value the function gives
// becomes the cell's). Range.Calculate calculates its cells; Range.Dirty marks them, calculated at
// once in automatic calculation, else when the calculation turns automatic again. Other formulas the
// stand-in does not calculate. Application.Run runs a registered one by its name, as an add-in's command.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace Microsoft.Office.Interop.Excel
{
    internal sealed class WorksheetFunctions
    {
        private static readonly Regex Call = new Regex(@"^=([A-Za-z_][\w.]*)\((.*)\)$");

        private readonly ApplicationClass _app;
        private readonly Dictionary<string, Func<object[], object>> _functions = new Dictionary<string, Func<object[], object>>(StringComparer.OrdinalIgnoreCase);
        private readonly List<Tuple<WorksheetClass, int, int>> _dirty = new List<Tuple<WorksheetClass, int, int>>();

        public WorksheetFunctions(ApplicationClass app)
        {
            _app = app;
        }

        public void Register(string name, Func<object[], object> function)
        {
            _functions[name] = function;
        }

        /// <summary>Calls the function registered under the name with no arguments; false when none is.</summary>
        public bool TryRun(string name, out object result)
        {
            Func<object[], object> function;
            result = null;
            if (!_functions.TryGetValue(name, out function))
                return false;
            result = function(new object[0]);
            return true;
        }

        public void Calculate(RangeClass range)
        {
            foreach (var (row, column) in Cells(range))
                Calculate(range.Sheet, row, column);
        }

        public void MarkDirty(RangeClass range)
        {
            foreach (var (row, column) in Cells(range))
                if (!_dirty.Contains(Tuple.Create(range.Sheet, row, column)))
                    _dirty.Add(Tuple.Create(range.Sheet, row, column));
            if (_app.Calculation != XlCalculation.xlCalculationManual)
                CalculateDirty();
        }

        public void CalculateDirty()
        {
            var dirty = _dirty.ToList();
            _dirty.Clear();
            foreach (var cell in dirty)
                Calculate(cell.Item1, cell.Item2, cell.Item3);
        }

        private static List<(int Row, int Column)> Cells(RangeClass range) =>
            range.Sheet.UsedCells().Where(cell => range.Holds(cell.Row, cell.Column)).ToList();

        private void Calculate(WorksheetClass sheet, int row, int column)
        {
            var formula = sheet.Peek(row, column).Formula;
            var call = formula == null ? null : Call.Match(formula);
            Func<object[], object> function;
            if (call == null || !call.Success || !_functions.TryGetValue(call.Groups[1].Value, out function))
                return;
            var arguments = new List<object>();
            foreach (Match argument in RtdServers.Argument.Matches(call.Groups[2].Value).Cast<Match>().Where(m => m.Length > 0))
            {
                object value;
                if (!TryValue(sheet, argument, out value))
                    return;
                arguments.Add(value);
            }
            _app.CallFunction(new RangeClass(sheet, row, column, row, column), () => function(arguments.ToArray()));
        }

        /// <summary>The value of an argument: text, a number, TRUE or FALSE, a reference's value; none is missing (null).</summary>
        private static bool TryValue(WorksheetClass sheet, Match argument, out object value)
        {
            string text = argument.Groups[2].Value.Trim();
            double number;
            value = argument.Groups[1].Success ? argument.Groups[1].Value.Replace("\"\"", "\"")
                : text.Length == 0 ? null
                : double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out number) ? (object)number
                : text.Equals("TRUE", StringComparison.OrdinalIgnoreCase) ? true
                : text.Equals("FALSE", StringComparison.OrdinalIgnoreCase) ? (object)false
                : null;
            if (value != null || text.Length == 0 || argument.Groups[1].Success)
                return true;
            try
            {
                value = ((Range)sheet.Resolve(text, null, null)).Value2;
                return true;
            }
            catch (COMException)
            {
                return false;
            }
        }
    }
}
