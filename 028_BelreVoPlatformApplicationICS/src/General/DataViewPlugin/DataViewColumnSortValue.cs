/*
 * Sort and equality key for a data view column, built from plot number, series number, optional
 * comparison number, data name and the report-view-optional flag. The data name goes through
 * FormatPathForDataColumn first, so names that differ only in stripped punctuation give equal
 * keys. The hash is computed once in the constructor; every field is readonly, so it stays valid
 * for the object's life. CompareTo orders by plot, then series, then comparison number, then the
 * optional flag, then name, while Equals checks the same fields with an ordinal name comparison.
 */
using System;

namespace BelreVo.Platform.Application.ICS.General.DataViewPlugin
{
    public class DataViewColumnSortValue : IComparable<DataViewColumnSortValue>, IEquatable<DataViewColumnSortValue>
    {
        private readonly int _plotNum;
        private readonly int _seriesNum;
        private readonly int? _compNum;
        /// <summary>
        /// Cached result of the constructor's hash combine, returned by GetHashCode and used as the
        /// first test in Equals.
        /// </summary>
        private readonly int _hashCode;
        private readonly string _dataName;
        private readonly bool _isReportViewOptionalData;

        public DataViewColumnSortValue(
            int plotNumber,
            int seriesNumber,
            int? compNumber,
            string dataName,
            bool isReportViewOptional)
        {
            _plotNum = plotNumber;
            _seriesNum = seriesNumber;
            _compNum = compNumber;
            // Stripping removes characters such as dots, brackets and commas, so "a.b[0]" is
            // stored as "ab0"; a null name makes Regex.Replace throw before any field is hashed.
            _dataName = DataGridEventArgsHelper.FormatPathForDataColumn(dataName);
            _isReportViewOptionalData = isReportViewOptional;
            int hashCode = _plotNum;
            // Standard multiply-by-397 then XOR combine; for plot 1 and series 2 this step gives
            // 397 ^ 2 = 399. Overflow wraps in the default unchecked context.
            hashCode = (hashCode * 397) ^ _seriesNum;
            // A null comparison number and 0 add the same value to the hash; Equals still tells
            // them apart.
            hashCode = (hashCode * 397) ^ (_compNum ?? 0);
            hashCode = (hashCode * 397) ^ _dataName.GetHashCode();
            hashCode = (hashCode * 397) ^ _isReportViewOptionalData.GetHashCode();
            _hashCode = hashCode;
        }

        // This is used when we may or may not have a real value, but we need a valid Comparable
        public static readonly DataViewColumnSortValue Min = new DataViewColumnSortValue(-1, -1, null, string.Empty, false);

        #region Operators

        /// <summary>
        /// Both operands must be non-null, because CompareTo reads the other instance's fields
        /// directly.
        /// </summary>
        public static bool operator <(DataViewColumnSortValue lhs, DataViewColumnSortValue rhs)
        {
            return lhs.CompareTo(rhs) < 0;
        }

        public static bool operator >(DataViewColumnSortValue lhs, DataViewColumnSortValue rhs)
        {
            return lhs.CompareTo(rhs) > 0;
        }

        public static bool operator ==(DataViewColumnSortValue lhs, DataViewColumnSortValue rhs)
        {
            // This is the static object.Equals, which handles null and same-reference cases before
            // calling the instance override, so it does not recurse into this operator.
            return Equals(lhs, rhs);
        }

        public static bool operator !=(DataViewColumnSortValue lhs, DataViewColumnSortValue rhs)
        {
            return !(lhs == rhs);
        }

        #endregion Operators

        #region Comparison

        public int CompareTo(DataViewColumnSortValue other)
        {
            int plotNumComparison = _plotNum.CompareTo(other._plotNum);
            if (plotNumComparison != 0)
            {
                return plotNumComparison;
            }

            int seriesNumComparison = _seriesNum.CompareTo(other._seriesNum);
            if (seriesNumComparison != 0)
            {
                return seriesNumComparison;
            }

            // When both comparison numbers are set they are compared; when both are null the code
            // falls through to the flag and name.
            if (_compNum.HasValue && other._compNum.HasValue)
            {
                int compNumComparison = _compNum.Value.CompareTo(other._compNum.Value);
                if (compNumComparison != 0)
                {
                    return compNumComparison;
                }
            }
            else if (_compNum.HasValue != other._compNum.HasValue)
            {
                // A key with a comparison number sorts after one without, so (1, 2, null) comes
                // before (1, 2, 0).
                if (_compNum.HasValue)
                {
                    return 1;
                }
                else
                {
                    return -1;
                }
            }

            if (_isReportViewOptionalData != other._isReportViewOptionalData)
            {
                // false sorts before true, so non-optional columns precede optional ones with the
                // same numbers.
                return _isReportViewOptionalData.CompareTo(other._isReportViewOptionalData);
            }

            return _dataName.CompareTo(other._dataName);
        }

        #endregion Comparison

        #region Equality / hashing

        public override bool Equals(object obj)
        {
            return Equals(obj as DataViewColumnSortValue);
        }

        /// <summary>
        /// Equality compares all fields, using the hash code as a quick first check.
        /// </summary>
        public bool Equals(DataViewColumnSortValue other)
        {
            // ReferenceEquals is used because == is overloaded here and would route back into
            // Equals.
            return !ReferenceEquals(other, null) && _hashCode == other._hashCode
                && _plotNum == other._plotNum
                && _seriesNum == other._seriesNum
                && _compNum == other._compNum
                && _isReportViewOptionalData == other._isReportViewOptionalData
                && string.Equals(_dataName, other._dataName, StringComparison.Ordinal);
        }

        public override int GetHashCode()
        {
            return _hashCode;
        }

        #endregion Equality / hashing
    }
}
