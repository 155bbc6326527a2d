/*
 * Checks Matrix<T>: it is filled row by row through Add and read by row and column. It rejects an
 * extra value once full, an out-of-range row and a zero dimension.
 */
using System;
using System.Linq;
using DMUtilities.Models;
using Xunit;

namespace DMUtilities.Tests
{
    public class MatrixTests
    {
        [Fact]
        public void Matrix_IsFilledRowByRowAndIndexedByRowAndColumn()
        {
            var matrix = new Matrix<int>(2, 3);
            foreach (var value in Enumerable.Range(1, 6))
                matrix.Add(value);

            // In a 2×3 matrix, row 1 starts after three values, so [1,2] is the sixth value added
            // and [1,0] the fourth.
            Assert.Equal(6, matrix[1, 2]);
            Assert.Equal(4, matrix[1, 0]);
            Assert.Equal(new[] { 1, 2, 3, 4, 5, 6 }, matrix.ToArray());
            Assert.Throws<InvalidOperationException>(() => matrix.Add(7));
            Assert.Throws<ArgumentOutOfRangeException>(() => matrix[2, 0]);
            Assert.Throws<ArgumentOutOfRangeException>(() => new Matrix<int>(0, 1));
        }
    }
}
