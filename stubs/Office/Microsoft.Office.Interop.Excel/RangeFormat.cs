// Stands in for Office (Excel): the formats of a range's cells (font, fill, borders, alignment, wrapping,
// characters), kept on each cell. Reading a range gives its top-left cell's format where the cells agree,
// and null where they differ, as Excel does; setting writes every cell.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    public partial class RangeClass
    {
        private static readonly Dictionary<string, object> Defaults = new Dictionary<string, object>
        {
            ["Font.Name"] = "Calibri", ["Font.Size"] = 11.0, ["Font.Color"] = 0.0, ["Font.ColorIndex"] = 1,
            ["Font.FontStyle"] = "Regular", ["Font.Strikethrough"] = false, ["Font.Subscript"] = false,
            ["Font.Superscript"] = false, ["Font.Underline"] = -4142,
            ["Interior.Color"] = 16777215.0, ["Interior.ColorIndex"] = -4142,
            ["Border.Color"] = 0.0, ["Border.ColorIndex"] = -4105, ["Border.LineStyle"] = -4142, ["Border.Weight"] = 2,
            ["WrapText"] = false, ["ShrinkToFit"] = false, ["Orientation"] = -4128, ["IndentLevel"] = 0,
            ["HorizontalAlignment"] = 1, ["VerticalAlignment"] = -4107, ["ColumnWidth"] = 8.43,
        };

        internal object GetFormat(string key)
        {
            var defaultKey = key.StartsWith("Border") ? "Border." + key.Substring(key.LastIndexOf('.') + 1) : key;
            Defaults.TryGetValue(defaultKey, out object fallback);
            object first = null;
            bool any = false;
            foreach (var (row, column) in AllCells())
            {
                var formats = Sheet.Peek(row, column).Formats;
                object value = formats != null && formats.TryGetValue(key, out object set) ? set : fallback;
                if (!any)
                {
                    first = value;
                    any = true;
                }
                else if (!Equals(first, value))
                    return null;
            }
            return any ? first : fallback;
        }

        internal void SetFormat(string key, object value)
        {
            foreach (var area in AreaList)
                for (int row = area.Row1; row <= area.Row2; row++)
                    for (int column = area.Column1; column <= area.Column2; column++)
                    {
                        var cell = Sheet.WritableCell(row, column);
                        (cell.Formats ?? (cell.Formats = new Dictionary<string, object>()))[key] = A1.Given(value);
                    }
        }

        /// <summary>
        /// Width is kept per cell in this stub, whereas in Excel it belongs to the column, so
        /// setting it on one cell changes the whole column.
        /// </summary>
        public dynamic ColumnWidth { get => GetFormat("ColumnWidth"); set => SetFormat("ColumnWidth", value); }

        /// <summary>
        /// Always reads false here, and setting true on a multi-cell range throws, while Excel
        /// merges those cells and reads true for merged ones.
        /// </summary>
        public dynamic MergeCells
        {
            get => false;
            set
            {
                if (Equals(A1.Given(value), true) && (Row1 != Row2 || Column1 != Column2))
                    throw A1.Error("The stand-in merges no cells.");
            }
        }

        public Range MergeArea => this;

        /// <summary>
        /// Throws on any multi-cell range, where Excel merges the cells.
        /// </summary>
        public void Merge([Optional] object Across)
        {
            if (Row1 != Row2 || Column1 != Column2)
                throw A1.Error("The stand-in merges no cells.");
        }

        public FormatConditions FormatConditions => new FormatConditionsClass();

        /// <summary>How many of the range's cells hold a value (COUNTA).</summary>
        internal int CountNonEmpty()
        {
            return Sheet.UsedCells().Count(cell => Row1 <= cell.Row && cell.Row <= Row2 && Column1 <= cell.Column && cell.Column <= Column2
                                                   && Sheet.Peek(cell.Row, cell.Column).GetValue(false) != null);
        }

        public object ClearContents()
        {
            foreach (var (row, column) in AllCells().ToList())
                Sheet.WritableCell(row, column).Enter(null);
            return true;
        }

        public void Dirty() => Sheet.Book.App.Functions.MarkDirty(this);

        public dynamic Calculate()
        {
            Sheet.Book.App.Functions.Calculate(this);
            return true;
        }

        /// <summary>
        /// Pastes only values or notes and ignores Operation, SkipBlanks and Transpose, while Excel
        /// also pastes formats, formulas and more and applies those options.
        /// </summary>
        public dynamic PasteSpecial([Optional] object Paste, [Optional] object Operation, [Optional] object SkipBlanks, [Optional] object Transpose)
        {
            var copied = Sheet.Book.App.CutCopyMode == XlCutCopyMode.xlCopy ? Sheet.Book.App.CopiedCells : null;
            var paste = (XlPasteType)A1.ToInt(Paste, (int)XlPasteType.xlPasteAll);
            if (copied == null)
                throw A1.Error("PasteSpecial method of Range class failed: no cells were copied.");
            if (paste != XlPasteType.xlPasteValues && paste != XlPasteType.xlPasteComments)
                throw A1.Error("PasteSpecial method of Range class failed: the stand-in pastes the values or the notes of copied cells.");
            Sheet.ThrowIfProtected();
            Calculation.Calculate(copied);
            var pasted = copied.AllCells().Select(c => (Target: (RangeClass)this[c.Row - copied.Row1 + 1, c.Column - copied.Column1 + 1], copied.Sheet.Peek(c.Row, c.Column).Constant,
                                                        Note: new RangeClass(copied.Sheet, c.Row, c.Column, c.Row, c.Column).Comment?.Text())).ToList();
            foreach (var (target, value, note) in pasted)
            {
                if (paste == XlPasteType.xlPasteValues)
                {
                    var cell = Sheet.WritableCell(target.Row1, target.Column1);
                    cell.Formula = null;
                    cell.Constant = value;
                    Sheet.Book.App.Rtd.Entered(Sheet, target.Row1, target.Column1);
                }
                else if (note != null)
                {
                    target.ClearComments();
                    target.AddComment(note);
                }
            }
            return true;
        }

        /// <summary>The stand-in's sheets hold no tables.</summary>
        public ListObject ListObject => null;

        public Font Font => new FontClass(this);
        public Interior Interior => new InteriorClass(this);
        public Borders Borders => new BordersClass(this);
        public CharactersIndexer Characters => new CharactersIndexer(this);
        /// <summary>
        /// Formats only the top-left value with the current culture, ignoring number format and
        /// column width, which Excel applies; Excel also gives null for differing texts.
        /// </summary>
        public dynamic Text => Convert.ToString(Sheet.Peek(Row1, Column1).GetValue(true), System.Globalization.CultureInfo.CurrentCulture) ?? "";
        /// <summary>
        /// Always empty here; Excel gives an apostrophe for a cell entered with one.
        /// </summary>
        public dynamic PrefixCharacter => "";

        public dynamic WrapText { get => GetFormat("WrapText"); set => SetFormat("WrapText", value); }
        public dynamic ShrinkToFit { get => GetFormat("ShrinkToFit"); set => SetFormat("ShrinkToFit", value); }
        public dynamic Orientation { get => GetFormat("Orientation"); set => SetFormat("Orientation", value); }
        public dynamic IndentLevel { get => GetFormat("IndentLevel"); set => SetFormat("IndentLevel", value); }
        public dynamic HorizontalAlignment { get => GetFormat("HorizontalAlignment"); set => SetFormat("HorizontalAlignment", value); }
        public dynamic VerticalAlignment { get => GetFormat("VerticalAlignment"); set => SetFormat("VerticalAlignment", value); }
    }

    public partial class FontClass : Font
    {
        private readonly RangeClass _range;

        internal FontClass(RangeClass range)
        {
            _range = range;
        }

        public object Color { get => _range.GetFormat("Font.Color"); set => _range.SetFormat("Font.Color", value); }
        public object ColorIndex { get => _range.GetFormat("Font.ColorIndex"); set => _range.SetFormat("Font.ColorIndex", value); }
        public object FontStyle { get => _range.GetFormat("Font.FontStyle"); set => _range.SetFormat("Font.FontStyle", value); }
        public object Name { get => _range.GetFormat("Font.Name"); set => _range.SetFormat("Font.Name", value); }
        public object Size { get => _range.GetFormat("Font.Size"); set => _range.SetFormat("Font.Size", value); }
        public object Strikethrough { get => _range.GetFormat("Font.Strikethrough"); set => _range.SetFormat("Font.Strikethrough", value); }
        public object Subscript { get => _range.GetFormat("Font.Subscript"); set => _range.SetFormat("Font.Subscript", value); }
        public object Superscript { get => _range.GetFormat("Font.Superscript"); set => _range.SetFormat("Font.Superscript", value); }
        public object Underline { get => _range.GetFormat("Font.Underline"); set => _range.SetFormat("Font.Underline", value); }
    }

    public partial class InteriorClass : Interior
    {
        private readonly RangeClass _range;

        internal InteriorClass(RangeClass range)
        {
            _range = range;
        }

        public object Color { get => _range.GetFormat("Interior.Color"); set => _range.SetFormat("Interior.Color", value); }
        public object ColorIndex { get => _range.GetFormat("Interior.ColorIndex"); set => _range.SetFormat("Interior.ColorIndex", value); }
    }

    public partial class BorderClass : Border
    {
        private readonly RangeClass _range;
        private readonly string _prefix;

        /// <summary>
        /// Each edge is written to every cell of the range, while Excel formats an outer edge only
        /// on the cells along the range's outline.
        /// </summary>
        internal BorderClass(RangeClass range, XlBordersIndex index)
        {
            _range = range;
            _prefix = "Border." + (int)index + ".";
        }

        public object Color { get => _range.GetFormat(_prefix + "Color"); set => _range.SetFormat(_prefix + "Color", value); }
        public object ColorIndex { get => _range.GetFormat(_prefix + "ColorIndex"); set => _range.SetFormat(_prefix + "ColorIndex", value); }
        public object LineStyle { get => _range.GetFormat(_prefix + "LineStyle"); set => _range.SetFormat(_prefix + "LineStyle", value); }
        public object Weight { get => _range.GetFormat(_prefix + "Weight"); set => _range.SetFormat(_prefix + "Weight", value); }
    }

    /// <summary>The edges of a range; a value set on all of them is read back when they agree.</summary>
    public class BordersClass : Borders
    {
        private static readonly XlBordersIndex[] Edges = { XlBordersIndex.xlEdgeLeft, XlBordersIndex.xlEdgeTop, XlBordersIndex.xlEdgeBottom, XlBordersIndex.xlEdgeRight };
        private readonly RangeClass _range;

        internal BordersClass(RangeClass range)
        {
            _range = range;
        }

        public Border this[XlBordersIndex Index] => new BorderClass(_range, Index);

        public object Color { get => Common(b => b.Color); set => All(b => b.Color = value); }
        public object ColorIndex { get => Common(b => b.ColorIndex); set => All(b => b.ColorIndex = value); }
        public object LineStyle { get => Common(b => b.LineStyle); set => All(b => b.LineStyle = value); }
        public object Weight { get => Common(b => b.Weight); set => All(b => b.Weight = value); }

        private object Common(Func<Border, object> read)
        {
            object first = read(this[Edges[0]]);
            foreach (var edge in Edges)
                if (!Equals(read(this[edge]), first))
                    return null;
            return first;
        }

        private void All(Action<Border> write)
        {
            foreach (var edge in Edges)
                write(this[edge]);
        }

        public IEnumerator GetEnumerator()
        {
            foreach (var edge in Edges)
                yield return this[edge];
        }
    }

    /// <summary>Range.Characters[Start, Length], a property that takes arguments.</summary>
    public class CharactersIndexer
    {
        private readonly RangeClass _range;

        internal CharactersIndexer(RangeClass range)
        {
            _range = range;
        }

        public Characters this[[Optional] object Start, [Optional] object Length] => new CharactersClass(_range, A1.ToInt(Start, 1), A1.Given(Length) == null ? -1 : A1.ToInt(Length, -1));

        /// <summary>Range.Characters.Font without arguments: the font of all the characters.</summary>
        public Font Font => _range.Font;
    }

    /// <summary>Characters of a cell's text; they share the cell's font, as the stand-in keeps one font a cell.</summary>
    public class CharactersClass : Characters
    {
        private readonly RangeClass _range;
        private readonly int _start;
        private readonly int _length;

        internal CharactersClass(RangeClass range, int start, int length)
        {
            _range = range;
            _start = Math.Max(1, start);
            _length = length;
        }

        private string Whole => (string)_range.Text;

        public object Parent => _range;
        public int Count => Text.Length;
        /// <summary>
        /// Changing this font formats the whole cell here, unlike Excel, which formats only these
        /// characters.
        /// </summary>
        public Font Font => _range.Font;

        public string Text
        {
            get
            {
                string whole = Whole;
                if (_start > whole.Length)
                    return "";
                int length = _length < 0 ? whole.Length - _start + 1 : Math.Min(_length, whole.Length - _start + 1);
                return whole.Substring(_start - 1, length);
            }
            set
            {
                string whole = Whole;
                int start = Math.Min(_start - 1, whole.Length);
                int length = _length < 0 ? whole.Length - start : Math.Min(_length, whole.Length - start);
                _range.Value = whole.Substring(0, start) + value + whole.Substring(start + length);
            }
        }
    }

    [ComImport, Guid("3E6D1B94-C20A-4F57-8B39-A7E5D0C2F618")]
    public interface Windows : IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        Window this[object Index] { get; }

        Window Item(object Index);
    }

    /// <summary>The stand-in opens no windows on its workbooks.</summary>
    public class WindowsClass : Windows
    {
        /// <summary>
        /// Lists no windows, while Excel lists each open workbook window.
        /// </summary>
        public int Count => 0;

        [IndexerName("_Default")]
        public Window this[object Index] => throw A1.Error("No window " + Index + ".");

        public Window Item(object Index) => this[Index];

        public IEnumerator GetEnumerator() => new Window[0].GetEnumerator();
    }
}
