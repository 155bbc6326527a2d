namespace BelreVo.Platform.Application.ICS.Model.FdsChart {
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using Platform.Application.ICS.Model.ChartBasicObjects.Data;

    /// <summary>
    /// A class used for generating data to be added to an FdsChart.
    /// </summary>
    public static class FdsChartDataGenerator {
        /// <summary>
        /// Generates an enumerable collection of add data object parameters for both X and Y axes.
        /// </summary>
        /// <param name="dataSet">The data set to be iterated over.</param>
        /// <param name="primaryDataPredicate">
        /// The predicate to identify the primary data object, which will tell us what the shape of
        /// the array of data will be.
        /// </param>
        /// <param name="startDataPoint">
        /// An optional data point, specifying when to start returning data points.
        /// </param>
        /// <returns>The enumerable collection of add data object parameters.</returns>
        public static IEnumerable<AddFdsChartDataObjectParameters> Generate(IEnumerable<ICS_Data> dataSet, Func<ICS_Data, bool> primaryDataPredicate, DataPoint startDataPoint = null) {
            // The data set is copied and the primary series found at construction, but the data
            // points are produced lazily, only once the result is enumerated.
            var impl = new Impl(dataSet, primaryDataPredicate);
            return impl.GenerateAddObjectParameters(startDataPoint);
        }

        /// <summary>
        /// An internal implementation of the data generation.
        /// </summary>
        private sealed class Impl {

            private ICS_Data PrimaryData { get; set; }

            private ICS_Data[] DataSet { get; set; }

            /// <summary>
            /// Initializes a new instance of the <see cref="Impl"/> class.
            /// </summary>
            /// <param name="dataSet">The data set to generate from.</param>
            /// <param name="primaryDataPredicate">The predicate for identifying the primary data from the set.</param>
            public Impl(IEnumerable<ICS_Data> dataSet, Func<ICS_Data, bool> primaryDataPredicate) {
                Contract.Requires(dataSet != null);
                Contract.Requires(primaryDataPredicate != null);
                Contract.Ensures(PrimaryData != null);

                DataSet = dataSet.ToArray();
                // Exactly one item must match the predicate; none or more than one throws here.
                PrimaryData = DataSet.Single(primaryDataPredicate);
            }

            /// <summary>
            /// Generates an enumerable collection of add data object parameters for both X and Y axes.
            /// </summary>
            /// <param name="startDataPoint">
            /// An optional data point, specifying when to start returning data points.
            /// </param>
            /// <returns>The enumerable collection of add data object parameters.</returns>
            public IEnumerable<AddFdsChartDataObjectParameters> GenerateAddObjectParameters(DataPoint startDataPoint) {
                // With no start point every scaled point is taken; otherwise each series is cut
                // from the given point onward.
                Func<ICS_Data, IEnumerable<DataPoint>> getData = data => startDataPoint == null
                                                                             ? data.GetScaledDataPoints()
                                                                             : data.GetScaledDataPointsStartingAt(startDataPoint);

                // The primary series' points are materialised once, because they supply the X
                // values and are used again to align the Y series.
                var primaryDataPoints = getData(this.PrimaryData).ToArray();
                // The first item yielded is always the X axis, built from the primary series; one
                // Y item per series follows, in data set order.
                yield return new AddFdsChartDataObjectParameters(this.PrimaryData.X.Name,
                    this.PrimaryData.XFlags,
                    this.PrimaryData.X.Label,
                    primaryDataPoints.Select(dp => dp.X.Value),
                    this.PrimaryData.X.ObjectAttributes.GetBuildAttributes(),
                    this.PrimaryData.X.ObjectAttributes.GetUserAttributes());

                // A single series is the primary itself, so its Y values are used directly with no
                // alignment.
                var data = DataSet.Length == 1
                               ? new List<IList<IComparable>> { primaryDataPoints.Select(dp => dp.Y.Value).ToList() }
                               : DataPointMatrixOperations.MapToPrimaryData(DataSet.Select(getData), primaryDataPoints);

                // Row i of the matrix belongs to the i-th series in DataSet, so the matrix rows
                // must keep the data set's order.
                var i = 0;
                foreach (var field in DataSet) {
                    yield return new AddFdsChartDataObjectParameters(field.Y.Name,
                        field.YFlags,
                        field.Y.Label,
                        data[i++],
                        field.Y.ObjectAttributes.GetBuildAttributes(),
                        field.Y.ObjectAttributes.GetUserAttributes());
                }
            }
        }
    }
}
