/*
 * Holds a fixed-size two-dimensional grid in one flat array in row-major order. Cells can be set
 * by row and column, or filled in sequence with Add, which fills row 0 from left to right, then
 * row 1, and so on. Enumeration always yields all Rows × Columns slots in that order, including
 * slots still holding default values.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace DMUtilities.Models
{
    public class Matrix<T> : IEnumerable<T>
    {
        private readonly T[] _array;
        /// <summary>
        /// The next flat slot for Add, which the indexer setter neither reads nor moves.
        /// </summary>
        private int _index;

        public Matrix(int rows, int columns)
        {
            if (rows <= 0) {
                throw new ArgumentOutOfRangeException(nameof(rows));
            }
            if (columns <= 0) {
                throw new ArgumentOutOfRangeException(nameof(columns));
            }
            Rows = rows;
            Columns = columns;
            _array = new T[rows * columns];
            _index = 0;
        }

        public T this[int rowIndex, int columnIndex]
        {
            get {
                CheckIndices(rowIndex, columnIndex);
                // For a 3×4 matrix, [1, 2] maps to flat index 1*4+2 = 6.
                return _array[(rowIndex * Columns) + columnIndex];
            }
            set
            {
                CheckIndices(rowIndex, columnIndex);
                _array[(rowIndex*Columns) + columnIndex] = value;
            }
        }

        public int Rows { get; }

        public int Columns { get; }

        public void Add(T value)
        {
            // Add stops once every slot has been filled in sequence, even if some slots were
            // already set by index.
            if (_index >= _array.Length) {
                throw new InvalidOperationException("Cannot add more items than the size of the matrix");
            }

            _array[_index] = value;
            ++_index;
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        public IEnumerator<T> GetEnumerator()
        {
            return ((IEnumerable<T>)_array).GetEnumerator();
        }

        protected void CheckIndices(int rowIndex, int columnIndex)
        {
            if (rowIndex < 0 || rowIndex >= Rows) {
                throw new ArgumentOutOfRangeException(nameof(rowIndex));
            }
            if (columnIndex < 0 || columnIndex >= Columns) {
                throw new ArgumentOutOfRangeException(nameof(columnIndex));
            }
        }
    }
}
