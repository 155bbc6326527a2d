using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data
{
    /// <summary>
    ///     Operations for data point matrices.
    /// </summary>
    public static class DataPointMatrixOperations
    {
        /// <summary>
        ///     Maps a data point matrix to a primary data vector resulting in a data point matrix where
        ///     all dimensions have the same cardinality.
        /// </summary>
        public static IList<IList<IComparable>> MapToPrimaryData(
            IEnumerable<IEnumerable<DataPoint>> dataPointMatrix,
            IEnumerable<DataPoint> primaryDataPoints)
        {
            Contract.Requires(primaryDataPoints != null);
            Contract.Requires(dataPointMatrix !=null);
            
            // This projection is lazy and is enumerated twice, once to build the index lookup and
            // once to drive the output rows, so the primary points must yield the same X sequence
            // both times.
            var alignmentVector = primaryDataPoints.Select(dataPoint => dataPoint.X.Value);

            var alignmentTable = GenerateAlignmentTable(dataPointMatrix, alignmentVector);

            // Taken from the table after generation, so it is the number of series in the matrix
            // and sets how many output lists are created.
            var alignmentVectorCount = alignmentTable.DataVectorCount;

            // Initialize matrix.
            var processedDataMatrix = new List<IList<IComparable>>(alignmentVectorCount);
            for (var index = 0; index < alignmentVectorCount; index++)
            {
                processedDataMatrix.Add(new List<IComparable>());
            }

            // Align data vectors.
            var alignmentIndex = 0;
            // Each output list gets exactly one entry per primary X, so every series ends up the
            // same length as the primary series; for 5 primary points and 3 series, the result is
            // 3 lists of 5.
            foreach (var currentPrimaryDataPoint in alignmentVector)
            {
                for (var dataVectorIndex = 0; dataVectorIndex < alignmentVectorCount; dataVectorIndex++)
                {
                    var matrixEntry = alignmentTable.GetAlignedEntry(
                        new DataMatrixCoordinate(alignmentIndex, dataVectorIndex));
                    // A null from the table means no point landed in that slot, which becomes the
                    // NA marker so the chart shows a gap.
                    if (matrixEntry == null)
                    {
                        matrixEntry = NA.Val;
                    }

                    var expandedDataPoint = (IComparable)matrixEntry;
                    processedDataMatrix[dataVectorIndex].Add(expandedDataPoint);
                }

                alignmentIndex++;
            }

            return processedDataMatrix;
        }

        private static AlignmentTable GenerateAlignmentTable(
            IEnumerable<IEnumerable<DataPoint>> allDataPoints,
            IEnumerable<IComparable> alignmentVector)
        {
            var alignmentTable = new AlignmentTable(alignmentVector);

            var dataPointVectorIndex = 0;
            // The series position becomes Y in the coordinate, so output list N matches input
            // series N; an empty series still takes a position and comes out as all NA.
            foreach (var dataPointVector in allDataPoints)
            {
                var dataPointIndex = 0;
                // The point's own index is carried in X but is not used for placement; only its X
                // value decides the slot.
                foreach (var dataPoint in dataPointVector)
                {
                    alignmentTable.Add(
                        dataPoint,
                        new DataMatrixCoordinate(dataPointIndex, dataPointVectorIndex));
                    dataPointIndex++;
                }

                dataPointVectorIndex++;
            }

            // Set after the loop so that it counts every series enumerated, including empty ones.
            alignmentTable.DataVectorCount = dataPointVectorIndex;
            return alignmentTable;
        }

        /// <summary>
        ///     An immutable type that points to a single coordinate in a data point matrix. The coordinate
        ///     system is as follows:
        /// 
        ///     X is the position in the dataPointVector
        ///         For a time series this represents the indice of the time vector entry.
        /// 
        ///     Y is the position in the dataPointMatrix
        ///         For a time series this represents the set of data points that relate to
        ///         a particular line.
        /// </summary>
        public struct DataMatrixCoordinate
        {
            public readonly int X;

            public readonly int Y;

            public DataMatrixCoordinate(int x, int y)
            {
                Contract.Requires(x >= 0 && y >= 0);

                this.X = x;
                this.Y = y;
            }

            public override string ToString()
            {
                Contract.Ensures(Contract.Result<string>() != null);
                var stringValue = X + ", " + Y;
                return stringValue;
            }
        }

        /// <summary>
        ///     An alignment table is a matrix of alignment values.
        /// </summary>
        private class AlignmentTable
        {
            public int DataVectorCount { get; set; }

            private readonly Dictionary<DataMatrixCoordinate, IComparable> _table;

            /// <summary>
            /// Keyed by object so X values are matched through their Equals and GetHashCode, not
            /// through IComparable ordering.
            /// </summary>
            private readonly Dictionary<object, List<int>> _alignmentVectorIndicesByValue;

            public AlignmentTable(IEnumerable<IComparable> alignmentVector)
            {
                this._table = new Dictionary<DataMatrixCoordinate, IComparable>();
                this._alignmentVectorIndicesByValue = new Dictionary<object, List<int>>();
                this.GenerateAlignmentVectorIndexLookup(alignmentVector);
            }

            private void GenerateAlignmentVectorIndexLookup(IEnumerable<IComparable> alignmentVector)
            {
                Contract.Requires(alignmentVector != null);
                
                // In the case of missing alignment values we need to be able to map missing
                // data points to the correct time alignment value. The indices represent
                // correct positions to move our line data to.
                var index = 0;
                foreach (var dataPointX in alignmentVector)
                {
                    List<int> indexList;
                    if (!this._alignmentVectorIndicesByValue.TryGetValue(dataPointX, out indexList))
                    {
                        indexList = this._alignmentVectorIndicesByValue[dataPointX] = new List<int>();
                    }

                    indexList.Add(index);
                    index++;
                }
            }

            private bool TryTranslateDataPointIntoAlignmentTableCoordinate(
                DataPoint dataPoint,
                DataMatrixCoordinate matrixCoordinate,
                out DataMatrixCoordinate alignmentCoordinate)
            {
                Contract.Requires(dataPoint != null);

                // Default coordinate is returned with false and must not be used by the caller.
                alignmentCoordinate = new DataMatrixCoordinate();

                // Find all of the indices that point to a data point with a correct X value.
                List<int> alignmentVectorIndices;
                // Points whose X value does not occur in the primary series have no slot and are
                // dropped rather than placed by position.
                if (!this._alignmentVectorIndicesByValue.TryGetValue(dataPoint.X.Value, out alignmentVectorIndices))
                {
                    return false;
                }

                // Every list in the lookup is created together with its first index, so an empty
                // list can only come from a broken lookup build.
                if (!alignmentVectorIndices.Any())
                {
                    throw new InvalidOperationException(
                        "The alignment vector indices lookup was not properly populated.");
                }

                // Find the first "unfilled" entry.
                foreach (var index in alignmentVectorIndices)
                {
                    var candidateAlignmentCoordinate = new DataMatrixCoordinate(
                        index,
                        matrixCoordinate.Y);
                    // A slot already taken in this series is skipped; once every slot for the X is
                    // filled, further points with the same X are dropped.
                    if (_table.ContainsKey(candidateAlignmentCoordinate))
                    {
                        continue;
                    }

                    alignmentCoordinate = candidateAlignmentCoordinate;
                    return true;
                }

                // There were no indices available meaning that all of the indices were filled.
                // We'll have to drop the point.
                return false;
            }

            public void Add(DataPoint dataPoint, DataMatrixCoordinate matrixCoordinate)
            {
                Contract.Requires(dataPoint != null);

                DataMatrixCoordinate alignmentCoordinate;
                if (!TryTranslateDataPointIntoAlignmentTableCoordinate(
                        dataPoint,
                        matrixCoordinate,
                        out alignmentCoordinate))
                {
                    // Missing alignment vector entries means data points don't fit into the
                    // alignment table. These are really missing points and don't need to be
                    // considered.
                    return;
                }

                // Dictionary.Add throws on a repeated key, which the search for an unfilled slot
                // above prevents.
                this._table.Add(alignmentCoordinate, dataPoint.Y.Value);
            }

            public IComparable GetAlignedEntry(DataMatrixCoordinate alignmentTableCoorindate)
            {
                IComparable entry;
                if (this._table.TryGetValue(alignmentTableCoorindate, out entry))
                {
                    return entry;
                }

                // Null marks an empty slot; callers turn it into the NA marker.
                return null;
            }
        }
    }
}
