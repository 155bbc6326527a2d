// Stands in for Office (Excel): Excel's properties that take arguments (Range["A1"], Offset[1, 0],
// Resize[2, 3], Address[false, false]). C# declares no such property, so each one here is a property
// whose value is indexed with Excel's parameters, under Excel's parameter names.
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    /// <summary>Range[Cell1, Cell2] of an application, a worksheet or a range.</summary>
    public sealed class RangeIndexer
    {
        private readonly Func<object, object, Range> _get;

        internal RangeIndexer(Func<object, object, Range> get)
        {
            _get = get;
        }

        public Range this[object Cell1, [Optional] object Cell2] => _get(Cell1, Cell2);
    }

    /// <summary>Range.Item[RowIndex, ColumnIndex]: as the range's default property.</summary>
    public sealed class ItemIndexer
    {
        private readonly RangeClass _range;

        internal ItemIndexer(RangeClass range)
        {
            _range = range;
        }

        public dynamic this[object RowIndex, [Optional] object ColumnIndex]
        {
            get => _range[RowIndex, ColumnIndex];
            set => _range[RowIndex, ColumnIndex] = value;
        }
    }

    /// <summary>Range.Offset[RowOffset, ColumnOffset].</summary>
    public sealed class OffsetIndexer
    {
        private readonly RangeClass _range;

        internal OffsetIndexer(RangeClass range)
        {
            _range = range;
        }

        public Range this[[Optional] object RowOffset, [Optional] object ColumnOffset] => _range.get_Offset(RowOffset, ColumnOffset);
    }

    /// <summary>Range.Resize[RowSize, ColumnSize].</summary>
    public sealed class ResizeIndexer
    {
        private readonly RangeClass _range;

        internal ResizeIndexer(RangeClass range)
        {
            _range = range;
        }

        public Range this[[Optional] object RowSize, [Optional] object ColumnSize] => _range.get_Resize(RowSize, ColumnSize);
    }

    /// <summary>
    /// Range.Address[RowAbsolute, ColumnAbsolute, ReferenceStyle, External, RelativeTo]; read without
    /// arguments it is the absolute A1 address, as Excel gives it.
    /// </summary>
    public sealed class AddressIndexer
    {
        private readonly RangeClass _range;

        internal AddressIndexer(RangeClass range)
        {
            _range = range;
        }

        public string this[[Optional] object RowAbsolute, [Optional] object ColumnAbsolute, [Optional] object ReferenceStyle,
                           [Optional] object External, [Optional] object RelativeTo]
            => _range.get_Address(RowAbsolute, ColumnAbsolute, ReferenceStyle == null || ReferenceStyle is System.Reflection.Missing ? XlReferenceStyle.xlA1 : (XlReferenceStyle)Convert.ToInt32(ReferenceStyle), External, RelativeTo);

        public static implicit operator string(AddressIndexer address) => address?.ToString();

        public static bool operator ==(AddressIndexer address, string text) => address?.ToString() == text;

        public static bool operator !=(AddressIndexer address, string text) => address?.ToString() != text;

        /// <summary>Visual Basic's &amp; of an address and text.</summary>
        [SpecialName]
        public static string op_Concatenate(AddressIndexer address, string text) => address + text;

        [SpecialName]
        public static string op_Concatenate(string text, AddressIndexer address) => text + address;

        public override bool Equals(object obj) => obj is AddressIndexer other ? ToString() == other.ToString() : obj is string text && ToString() == text;

        public override int GetHashCode() => ToString().GetHashCode();

        public override string ToString() => _range.get_Address();
    }
}

namespace Microsoft.Office.Interop.Excel
{
    /// <summary>Application.International[Index]: the settings of the invariant culture (list separator ",", decimal ".", thousands ",", currency "¤").</summary>
    public sealed class InternationalIndexer
    {
        public object this[XlApplicationInternational Index]
        {
            get
            {
                var format = System.Globalization.CultureInfo.InvariantCulture;
                switch (Index)
                {
                    case XlApplicationInternational.xlListSeparator: return format.TextInfo.ListSeparator;
                    case XlApplicationInternational.xlDecimalSeparator: return format.NumberFormat.NumberDecimalSeparator;
                    case XlApplicationInternational.xlThousandsSeparator: return format.NumberFormat.NumberGroupSeparator;
                    case XlApplicationInternational.xlGeneralFormatName: return "General";
                    case XlApplicationInternational.xlCurrencyCode: return format.NumberFormat.CurrencySymbol;
                    case XlApplicationInternational.xlDateOrder: return 0; // month-day-year, as the invariant culture writes dates
                    default: throw A1.Error("The stand-in has no international setting " + Index + ".");
                }
            }
        }
    }
}
