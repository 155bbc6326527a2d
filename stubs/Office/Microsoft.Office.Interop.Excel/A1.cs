// Stands in for Office (Excel): reading and writing cell addresses, as Excel's own references do.
using System;
using System.Globalization;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;

namespace Microsoft.Office.Interop.Excel
{
    /// <summary>
    /// A1 and R1C1 references of a rectangular area: "$A$1", "B2:C3", "A:B", "1:3", "'My Sheet'!A1".
    /// Rows and columns are 1-based and bounded by the sheet's size.
    /// </summary>
    internal static class A1
    {
        public const int MaxRows = 1048576;
        public const int MaxColumns = 16384;

        /// <summary>Excel's answer to a reference or argument it can't use.</summary>
        public static COMException Error(string message)
        {
            return new COMException(message, unchecked((int)0x800A03EC));
        }

        public static string ColumnName(int column)
        {
            var name = new StringBuilder();
            for (; column > 0; column = (column - 1) / 26)
                name.Insert(0, (char)('A' + (column - 1) % 26));
            return name.ToString();
        }

        /// <summary>Splits "Sheet1!A1" or "'My Sheet'!A1" into the sheet name (null when none) and the reference.</summary>
        public static string SplitSheet(string reference, out string sheet)
        {
            sheet = null;
            int bang = reference.LastIndexOf('!');
            if (bang < 0)
                return reference;
            sheet = reference.Substring(0, bang).Trim('\'').Replace("''", "'");
            int book = sheet.IndexOf(']');
            if (book >= 0)
                sheet = sheet.Substring(book + 1);
            return reference.Substring(bang + 1);
        }

        /// <summary>Reads an area such as "$A$1:B2", "A:A" or "3:4"; false when it isn't one.</summary>
        public static bool TryParseArea(string reference, out int row1, out int column1, out int row2, out int column2)
        {
            row1 = column1 = row2 = column2 = 0;
            string[] parts = reference.Replace("$", "").Trim().Split(':');
            if (parts.Length > 2)
                return false;
            if (!TryParsePart(parts[0], out row1, out column1))
                return false;
            row2 = row1;
            column2 = column1;
            if (parts.Length == 2 && !TryParsePart(parts[1], out row2, out column2))
                return false;
            // A whole row ("3") or column ("A") spans the sheet the other way; both ends must be of one kind.
            if ((row1 == 0) != (row2 == 0) || (column1 == 0) != (column2 == 0))
                return false;
            if (row1 == 0) { row1 = 1; row2 = MaxRows; }
            if (column1 == 0) { column1 = 1; column2 = MaxColumns; }
            Order(ref row1, ref row2);
            Order(ref column1, ref column2);
            return true;
        }

        private static void Order(ref int first, ref int last)
        {
            if (first > last) { int swap = first; first = last; last = swap; }
        }

        /// <summary>One end of an area: "B2", "B" (whole column: row 0) or "2" (whole row: column 0).</summary>
        private static bool TryParsePart(string part, out int row, out int column)
        {
            row = column = 0;
            int i = 0;
            for (; i < part.Length && char.ToUpperInvariant(part[i]) >= 'A' && char.ToUpperInvariant(part[i]) <= 'Z'; i++)
            {
                column = column * 26 + (char.ToUpperInvariant(part[i]) - 'A' + 1);
                if (column > MaxColumns)
                    return false;
            }
            string digits = part.Substring(i);
            if (digits.Length > 0 && (!int.TryParse(digits, NumberStyles.None, CultureInfo.InvariantCulture, out row) || row < 1 || row > MaxRows))
                return false;
            return part.Length > 0;
        }

        /// <summary>
        /// The reference of an area as Range.Address gives it: A1 or R1C1, each end absolute or relative
        /// (R1C1 relative counts from relativeTo's top-left cell), whole rows and columns written short.
        /// </summary>
        public static string Format(int row1, int column1, int row2, int column2, bool rowAbsolute, bool columnAbsolute,
                                     XlReferenceStyle style, int relativeRow, int relativeColumn)
        {
            bool wholeRows = column1 == 1 && column2 == MaxColumns;
            bool wholeColumns = row1 == 1 && row2 == MaxRows && !wholeRows;
            if (style == XlReferenceStyle.xlR1C1)
            {
                string rows1 = R1C1Part('R', row1, rowAbsolute, relativeRow);
                string rows2 = R1C1Part('R', row2, rowAbsolute, relativeRow);
                string columns1 = R1C1Part('C', column1, columnAbsolute, relativeColumn);
                string columns2 = R1C1Part('C', column2, columnAbsolute, relativeColumn);
                if (wholeRows)
                    return row1 == row2 ? rows1 : rows1 + ":" + rows2;
                if (wholeColumns)
                    return column1 == column2 ? columns1 : columns1 + ":" + columns2;
                string first = rows1 + columns1;
                return row1 == row2 && column1 == column2 ? first : first + ":" + rows2 + columns2;
            }
            string r = rowAbsolute ? "$" : "";
            string c = columnAbsolute ? "$" : "";
            if (wholeRows)
                return r + row1 + ":" + r + row2;
            if (wholeColumns)
                return c + ColumnName(column1) + ":" + c + ColumnName(column2);
            string topLeft = c + ColumnName(column1) + r + row1;
            return row1 == row2 && column1 == column2 ? topLeft : topLeft + ":" + c + ColumnName(column2) + r + row2;
        }

        private static string R1C1Part(char letter, int index, bool absolute, int relativeTo)
        {
            if (absolute)
                return letter + index.ToString(CultureInfo.InvariantCulture);
            int offset = index - relativeTo;
            return offset == 0 ? letter.ToString() : letter + "[" + offset.ToString(CultureInfo.InvariantCulture) + "]";
        }

        /// <summary>A sheet name as a reference writes it: quoted when it holds more than letters, digits, '_' and '.'.</summary>
        public static string QuoteSheet(string sheet)
        {
            return NeedsQuotes(sheet) ? "'" + sheet.Replace("'", "''") + "'" : sheet;
        }

        public static bool NeedsQuotes(string name)
        {
            foreach (char ch in name)
            {
                if (!char.IsLetterOrDigit(ch) && ch != '_' && ch != '.')
                    return true;
            }
            return false;
        }

        /// <summary>An optional argument's value: null when the caller left it out.</summary>
        public static object Given(object argument)
        {
            return argument == null || argument is Missing ? null : argument;
        }

        public static int ToInt(object argument, int missing)
        {
            object given = Given(argument);
            return given == null ? missing : Convert.ToInt32(given, CultureInfo.InvariantCulture);
        }

        public static bool ToBool(object argument, bool missing)
        {
            object given = Given(argument);
            return given == null ? missing : Convert.ToBoolean(given, CultureInfo.InvariantCulture);
        }
    }
}
