// Stands in for Office (Excel): the range's members that read across its cells (entire rows and columns,
// areas, formulas in R1C1 form, search and replace, special cells and precedents), over all of a range's
// areas; cells found, or ranges joined, make as few areas as their rectangles allow.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace Microsoft.Office.Interop.Excel
{
    public partial class RangeClass
    {
        private static readonly Regex A1Reference = new Regex(@"(?<![A-Za-z_\d.!$])(\$?)([A-Za-z]{1,3})(\$?)(\d+)(?![\d(A-Za-z_])");
        private static readonly Regex R1C1Reference = new Regex(@"(?<![A-Za-z_\d.])R(\[-?\d+\]|\d+)?C(\[-?\d+\]|\d+)?(?![\d(A-Za-z_])");

        public Range EntireRow => new RangeClass(Sheet, Row1, 1, Row2, A1.MaxColumns, RangeUnit.Rows);
        public Range EntireColumn => new RangeClass(Sheet, 1, Column1, A1.MaxRows, Column2, RangeUnit.Columns);
        public Areas Areas => new AreasClass(this);

        internal bool Holds(int row, int column) =>
            _areas != null ? _areas.Any(area => area.Holds(row, column)) : row >= Row1 && row <= Row2 && column >= Column1 && column <= Column2;

        public dynamic HasFormula
        {
            get
            {
                int withFormula = AllCells().Count(c => Sheet.Peek(c.Row, c.Column).Formula != null);
                return withFormula == 0 ? false : withFormula == AreaList.Sum(area => (long)area.RowCount * area.ColumnCount) ? (object)true : null;
            }
        }

        public dynamic FormulaR1C1
        {
            get => Read2((cell, row, column) => ToR1C1(cell.FormulaText, row, column));
            set
            {
                for (int row = Row1; row <= Row2; row++)
                    for (int column = Column1; column <= Column2; column++)
                        Sheet.WritableCell(row, column).Enter(value is string text ? ToA1(text, row, column) : value);
            }
        }

        /// <summary>
        /// Excel 365's dynamic-array formula, which the older type library lacks (callers reach it late-bound).
        /// The stand-in has no implicit intersection, so it is the classic formula.
        /// </summary>
        public dynamic Formula2
        {
            get => Formula;
            set => Formula = value;
        }

        /// <summary>Whether the cell is part of a dynamic array's spill (late-bound, as Formula2): the stand-in calculates no array, so none spills.</summary>
        public bool HasSpill => false;

        /// <summary>The dynamic-array formula in R1C1 form (late-bound, as Formula2).</summary>
        public dynamic Formula2R1C1
        {
            get => FormulaR1C1;
            set => FormulaR1C1 = value;
        }

        /// <summary>
        /// Excel enters one array formula over the whole range and reports it through HasArray and
        /// CurrentArray; here setting is the same as setting Formula, so no array formula is made,
        /// HasArray always reads false and CurrentArray always throws.
        /// </summary>
        public dynamic FormulaArray
        {
            get => Sheet.Peek(Row1, Column1).FormulaText;
            set => Formula = value;
        }

        public dynamic HasArray => false;

        public Range CurrentArray => throw A1.Error("No cell of the range is part of an array.");

        public dynamic Precedents
        {
            get
            {
                // Excel's Precedents gives all precedents, including the cells those cells refer
                // to in turn; here only the references written in the range's own formulas are
                // taken, one level deep.
                var cells = new List<Tuple<int, int>>();
                foreach (var (row, column) in AllCells())
                {
                    string formula = Sheet.Peek(row, column).Formula;
                    if (formula == null)
                        continue;
                    foreach (Match reference in Regex.Matches(formula, @"(\$?[A-Za-z]{1,3}\$?\d+)(:\$?[A-Za-z]{1,3}\$?\d+)?"))
                    {
                        if (!A1.TryParseArea(reference.Value.Replace("$", ""), out int r1, out int c1, out int r2, out int c2))
                            continue;
                        for (int r = r1; r <= r2; r++)
                            for (int c = c1; c <= c2; c++)
                                cells.Add(Tuple.Create(r, c));
                    }
                }
                return Found(cells.Select(c => (c.Item1, c.Item2)), "No cells were found.");
            }
        }

        /// <summary>
        /// Excel saves LookIn, LookAt, SearchOrder and MatchByte between calls and uses the saved
        /// ones when they are omitted; here an omitted one always means formulas, part of the text
        /// and by rows, and MatchByte and SearchFormat are ignored.
        /// </summary>
        public Range Find(object what, [Optional] object after, [Optional] object lookIn, [Optional] object lookAt, [Optional] object searchOrder, [Optional] object searchDirection, [Optional] object matchCase, [Optional] object matchByte, [Optional] object searchFormat)
        {
            string sought = Convert.ToString(A1.Given(what));
            bool whole = A1.Given(lookAt) is XlLookAt givenLookAt && givenLookAt == XlLookAt.xlWhole;
            bool values = A1.Given(lookIn) is XlFindLookIn givenLookIn && givenLookIn == XlFindLookIn.xlValues;
            var comparison = A1.ToBool(matchCase, false) ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
            var order = A1.Given(searchOrder) is XlSearchOrder givenOrder && givenOrder == XlSearchOrder.xlByColumns
                ? AllCells().OrderBy(c => c.Column).ThenBy(c => c.Row).ToList()
                : AllCells().ToList();
            if (A1.Given(searchDirection) is XlSearchDirection direction && direction == XlSearchDirection.xlPrevious)
                order.Reverse();
            // Without After, Excel starts after the range's top left cell, so that cell is
            // searched last; here the search starts at the first cell of the order, the top left
            // one unless xlPrevious reversed it.
            int start = A1.Given(after) is RangeClass afterCell ? order.FindIndex(c => c.Row == afterCell.Row1 && c.Column == afterCell.Column1) + 1 : 0;
            for (int i = 0; i < order.Count; i++)
            {
                var (row, column) = order[(start + i) % order.Count];
                var cell = Sheet.Peek(row, column);
                string text = values ? Convert.ToString(cell.GetValue(false), System.Globalization.CultureInfo.InvariantCulture) ?? "" : cell.FormulaText;
                if (whole ? string.Equals(text, sought, comparison) : text.IndexOf(sought, comparison) >= 0)
                    return new RangeClass(Sheet, row, column, row, column);
            }
            return null;
        }

        /// <summary>
        /// Excel uses its saved LookAt and other settings when they are omitted; here an omitted
        /// LookAt always means part of the text, and SearchOrder, MatchByte and both formats are
        /// ignored.
        /// </summary>
        public bool Replace(object What, object Replacement, [Optional] object LookAt, [Optional] object SearchOrder, [Optional] object MatchCase,
                            [Optional] object MatchByte, [Optional] object SearchFormat, [Optional] object ReplaceFormat)
        {
            string what = Convert.ToString(A1.Given(What)), replacement = Convert.ToString(A1.Given(Replacement)) ?? "";
            if (string.IsNullOrEmpty(what))
                return false;
            bool whole = A1.Given(LookAt) is XlLookAt lookAt && lookAt == XlLookAt.xlWhole;
            var options = A1.ToBool(MatchCase, false) ? RegexOptions.None : RegexOptions.IgnoreCase;
            foreach (var (row, column) in AllCells())
            {
                string text = Sheet.Peek(row, column).FormulaText;
                if (text.Length == 0)
                    continue;
                string replaced = whole
                    ? (string.Equals(text, what, options == RegexOptions.None ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase) ? replacement : text)
                    : Regex.Replace(text, Regex.Escape(what), replacement.Replace("$", "$$"), options);
                if (replaced != text)
                    Sheet.WritableCell(row, column).Enter(replaced);
            }
            return true;
        }

        /// <summary>
        /// Excel applies SpecialCells on a single cell to the whole used range, filters constants
        /// and formulas by the kinds in Value, and has more types, such as visible cells and
        /// comments; here only the range's own cells are read, Value is ignored and any other type
        /// gives every cell.
        /// </summary>
        public Range SpecialCells(XlCellType Type, [Optional] object Value)
        {
            IEnumerable<(int Row, int Column)> found;
            switch (Type)
            {
                case XlCellType.xlCellTypeConstants:
                    found = AllCells().Where(c => Sheet.Peek(c.Row, c.Column).Formula == null && Sheet.Peek(c.Row, c.Column).Constant != null);
                    break;
                case XlCellType.xlCellTypeFormulas:
                    found = AllCells().Where(c => Sheet.Peek(c.Row, c.Column).Formula != null);
                    break;
                case XlCellType.xlCellTypeBlanks:
                    found = AllCells().Where(c => Sheet.Peek(c.Row, c.Column).Formula == null && Sheet.Peek(c.Row, c.Column).Constant == null);
                    break;
                case XlCellType.xlCellTypeAllValidation:
                    found = AllCells().Where(c => Sheet.Peek(c.Row, c.Column).Formats?.ContainsKey(ValidationClass.Key) == true);
                    break;
                case XlCellType.xlCellTypeLastCell:
                    var used = Sheet.UsedCells().ToList();
                    found = used.Count == 0 ? new[] { (1, 1) } : new[] { (used.Max(c => c.Row), used.Max(c => c.Column)) };
                    break;
                default:
                    found = AllCells();
                    break;
            }
            return Found(found, "No cells were found.");
        }

        private IEnumerable<(int Row, int Column)> AllCells()
        {
            if (_areas != null)
                return _areas.SelectMany(area => area.AllCells());
            // A whole sheet is read through its used cells only.
            if ((long)RowCount * ColumnCount > 100000)
                return Sheet.UsedCells().Where(c => c.Row >= Row1 && c.Row <= Row2 && c.Column >= Column1 && c.Column <= Column2).OrderBy(c => c.Row).ThenBy(c => c.Column);
            return from row in Enumerable.Range(Row1, RowCount) from column in Enumerable.Range(Column1, ColumnCount) select (row, column);
        }

        /// <summary>The cells found on the sheet, in as few areas as they make; none found throws, as in Excel.</summary>
        private RangeClass Found(IEnumerable<(int Row, int Column)> cells, string noneMessage)
        {
            var areas = cells.Distinct().OrderBy(c => c.Row).ThenBy(c => c.Column).Select(c => new RangeClass(Sheet, c.Row, c.Column, c.Row, c.Column)).ToList();
            if (areas.Count == 0)
                throw A1.Error(noneMessage);
            return Join(areas);
        }

        /// <summary>
        /// The areas as one range: an area is joined to another when together they make one rectangle
        /// (the one holds the other, or they share their rows or columns and touch), else it is one more area.
        /// </summary>
        internal static RangeClass Join(IEnumerable<RangeClass> areas)
        {
            var joined = new List<RangeClass>();
            foreach (var next in areas)
            {
                var area = new RangeClass(next.Sheet, next.Row1, next.Column1, next.Row2, next.Column2);
                int at = joined.Count;
                for (int i = 0; i < joined.Count; i++)
                {
                    var other = joined[i];
                    bool sameRows = other.Row1 == area.Row1 && other.Row2 == area.Row2, sameColumns = other.Column1 == area.Column1 && other.Column2 == area.Column2;
                    if ((other.Holds(area.Row1, area.Column1) && other.Holds(area.Row2, area.Column2)) ||
                        (area.Holds(other.Row1, other.Column1) && area.Holds(other.Row2, other.Column2)) ||
                        (sameRows && area.Column1 <= other.Column2 + 1 && other.Column1 <= area.Column2 + 1) ||
                        (sameColumns && area.Row1 <= other.Row2 + 1 && other.Row1 <= area.Row2 + 1))
                    {
                        area = new RangeClass(area.Sheet, Math.Min(area.Row1, other.Row1), Math.Min(area.Column1, other.Column1),
                                              Math.Max(area.Row2, other.Row2), Math.Max(area.Column2, other.Column2));
                        joined.RemoveAt(i);
                        at = Math.Min(at, i);
                        i = -1;
                    }
                }
                joined.Insert(Math.Min(at, joined.Count), area);
            }
            return new RangeClass(joined);
        }

        private object Read2(Func<Cell, int, int, object> read)
        {
            if (Row1 == Row2 && Column1 == Column2)
                return read(Sheet.Peek(Row1, Column1), Row1, Column1);
            var values = Array.CreateInstance(typeof(object), new[] { RowCount, ColumnCount }, new[] { 1, 1 });
            for (int row = Row1; row <= Row2; row++)
                for (int column = Column1; column <= Column2; column++)
                    values.SetValue(read(Sheet.Peek(row, column), row, column), row - Row1 + 1, column - Column1 + 1);
            return values;
        }

        /// <summary>A formula's A1 references as R1C1 ones relative to the cell (row, column); $ makes a part absolute.</summary>
        internal static string ToR1C1(string formula, int row, int column)
        {
            if (formula == null || !formula.StartsWith("="))
                return formula;
            return A1Reference.Replace(formula, m =>
            {
                if (!A1.TryParseArea(m.Groups[2].Value + m.Groups[4].Value, out int r, out int c, out _, out _))
                    return m.Value;
                string rows = m.Groups[3].Value == "$" ? "R" + r : r == row ? "R" : "R[" + (r - row) + "]";
                string columns = m.Groups[1].Value == "$" ? "C" + c : c == column ? "C" : "C[" + (c - column) + "]";
                return rows + columns;
            });
        }

        /// <summary>A formula's R1C1 references as A1 ones for the cell (row, column).</summary>
        internal static string ToA1(string formula, int row, int column)
        {
            if (formula == null || !formula.StartsWith("="))
                return formula;
            return R1C1Reference.Replace(formula, m =>
            {
                string Part(Group group, int origin, out bool absolute)
                {
                    absolute = group.Success && !group.Value.StartsWith("[");
                    if (!group.Success)
                        return origin.ToString();
                    return absolute ? group.Value : (origin + int.Parse(group.Value.Trim('[', ']'))).ToString();
                }
                int r = int.Parse(Part(m.Groups[1], row, out bool rowAbsolute));
                int c = int.Parse(Part(m.Groups[2], column, out bool columnAbsolute));
                return (columnAbsolute ? "$" : "") + A1.ColumnName(c) + (rowAbsolute ? "$" : "") + r;
            });
        }
    }

    public partial interface Areas
    {
        int Count { get; }

        Range Item(int Index);
    }

    /// <summary>The rectangles of cells a range is made of, in order.</summary>
    public class AreasClass : Areas
    {
        private readonly IList<RangeClass> _areas;

        internal AreasClass(RangeClass range)
        {
            _areas = range.AreaList;
        }

        public int Count => _areas.Count;

        public Range Item(int Index) => Index >= 1 && Index <= _areas.Count ? _areas[Index - 1] : throw A1.Error("No area " + Index + ".");

        public IEnumerator GetEnumerator() => _areas.GetEnumerator();
    }
}
