/*
 * Extracts one row or one column from the value grid of an Excel range, and adds small helpers for
 * table axes, protobuf values and removing list items by index. GetValueSlice reads range.Value.
 * GetValueSliceImpl turns that value into a two-dimensional object array. Get2DArraySlice then
 * walks the chosen row or column between that array's own lower and upper bounds. Axis X picks a
 * row slice and Y a column slice; InputItemSize likewise pairs X with the row count and Y with the
 * column count.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Google.Protobuf.WellKnownTypes;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    public static class CydaDexExtensions
    {
        public static IEnumerable<object> GetValueSlice(this Microsoft.Office.Interop.Excel.Range range, TableAxis direction, int index)
        {
            IEnumerable<object> valueAsArray = GetValueSliceImpl(range.Value, direction, index);

            return valueAsArray;
        }

        /// <summary>
        /// Returns null for a null value. A single-cell scalar is wrapped in a 1×1 array whose
        /// bounds start at 1, so index 1 is the only valid slice for it. An array value must be a
        /// two-dimensional object array for the cast to succeed.
        /// </summary>
        internal static IEnumerable<object> GetValueSliceImpl(object array, TableAxis direction, int index)
        {
            if (array == null)
            {
                return null;
            }

            object[,] value2DArray;
            if (array is Array)
            {
                value2DArray = (object[,])array;
            }
            else
            {
                value2DArray = (object[,])Array.CreateInstance(typeof(object), new[] { 1, 1 }, new[] { 1, 1 });
                value2DArray[1, 1] = array;
            }

            return Get2DArraySlice(value2DArray, index, direction == TableAxis.X);
        }

        /// <summary>
        /// Consider 2D array.
        /// [1,2,3]
        /// [4,5,6]
        /// [7,8,9]
        /// 
        /// the row slice at index 0 will be [1,2,3]
        /// the row slice at index 1 will be [4,5,6]
        /// 
        /// the column slice at index 0 will be [1,4,7]
        /// the column slice at index 1 will be [2,5,8]
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="array"></param>
        /// <param name="sliceIndex"></param>
        /// <param name="sliceDirectionIsRow"></param>
        /// <returns></returns>
        private static IEnumerable<T> Get2DArraySlice<T>(T[,] array, int sliceIndex, bool sliceDirectionIsRow = true)
        {
           // For a row slice the walk runs along dimension 1 (columns), and sliceIndex is checked
           // against the other dimension (rows); a column slice does the reverse.
           int dimension = sliceDirectionIsRow ? 1 : 0;

            Func<int, T> valueToAddAtIndex = n => sliceDirectionIsRow ? array[sliceIndex, n] : array[n, sliceIndex];

            IEnumerable<int> CompleteRange(int dimensionToPivotOn)
            {
                var indexes = new List<int>();
                for (int i = array.GetLowerBound(dimensionToPivotOn); i <= array.GetUpperBound(dimensionToPivotOn); i++)
                {
                    indexes.Add(i);
                }

                return indexes;
            }

            // The bounds come from the array itself, so a 1-based Excel array rejects index 0.
            // Example: for a 3×3 array with bounds 1..3, a row slice at index 2 collects [2,1],
            // [2,2] and [2,3].
            if (sliceIndex > array.GetUpperBound(dimension == 1 ? 0 : 1)
                || sliceIndex < array.GetLowerBound(dimension == 1 ? 0 : 1))
            {
                throw new IndexOutOfRangeException($"The requested slice index does not exist!");
            }

            var valuesToKeep = new List<T>();
            var fullRangeOfValidIndices = CompleteRange(dimension);

            foreach (var i in fullRangeOfValidIndices)
            {
                valuesToKeep.Add(valueToAddAtIndex(i));
            }

            return valuesToKeep;
        }

        public static int InputItemSize(this Microsoft.Office.Interop.Excel.Range input, TableAxis direction)
        {
            return direction == TableAxis.X ? input.Rows.Count : input.Columns.Count;
        }

        public static TableAxis Inverse(this TableAxis axis)
        {
            return axis == TableAxis.X
                       ? TableAxis.Y
                       : TableAxis.X;
        }

        /// <summary>
        /// Numbers go through Convert.ToInt32, which rounds halves to the nearest even integer (2.5
        /// gives 2, 3.5 gives 4) and throws OverflowException outside the int range. Strings are
        /// parsed with the current culture and throw FormatException if they are not integers.
        /// Every other kind ends at InvalidCastException.
        /// </summary>
        public static int AsInt(this Value value)
        {
            if (value == null)
            {
                throw new ArgumentNullException(nameof(value));
            }

            switch (value.KindCase)
            {
                case Value.KindOneofCase.NumberValue:
                    return Convert.ToInt32(value.NumberValue);
                case Value.KindOneofCase.StringValue:
                    return Convert.ToInt32(value.StringValue);
            }

            throw new InvalidCastException();
        }

        public static void RemoveAllAtIndices(this IList<object> input, IEnumerable<int> indices)
        {
            var hash = new HashSet<int>(indices);
            // Walks backward so that a removal never shifts indices still to be checked. Duplicate
            // indices collapse in the set, and indices outside the list are ignored; for example,
            // [a,b,c,d] with {1,3,3} becomes [a,c].
            for (int i = input.Count - 1; i >= 0; i--)
            {
                if (hash.Contains(i))
                {
                    input.RemoveAt(i);
                }
            }
        }
    }
}
