namespace BelreVo.Platform.Application.ICS.Model
{
    using System.Diagnostics.Contracts;

    /// <summary>
    /// Information necessary to support FDS-Chart.
    /// </summary>
    public sealed class FdsChartDataNameInfo
    {
        private readonly string _x;
        private readonly string _y;

        /// <summary>
        /// Gets the label role. This role contains sequential numbers of data point
        /// and can be used to substitute for category names for graphical representation.
        /// </summary>
        public string X
        {
            get
            {
                return this._x;
            }
        }

        /// <summary>
        /// Gets the data role. This role is where chart data are stored.
        /// </summary>
        public string Y
        {
            get
            {
                return this._y;
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FdsChartDataNameInfo"/> class.
        /// </summary>
        /// <param name="x">The data role of StringData that contains X data.</param>
        /// <param name="y">The data role of DoubleData that contains Y data.</param>
        public FdsChartDataNameInfo(string x, string y)
        {
            // Both names must be non-empty, and With revalidates through this constructor.
            Contract.Requires(!string.IsNullOrEmpty(x));
            Contract.Requires(!string.IsNullOrEmpty(y));
            this._x = x;
            this._y = y;
        }

        /// <summary>
        /// Returns a copy of this object but with its values replaced (only) with the parameters
        /// provided.
        /// </summary>
        /// <param name="x"> The data role of StringData that contains X data.</param>
        /// <param name="y"> The data role of DoubleData that contains Y data.</param>
        /// <returns>
        /// An <see cref="FdsChartDataNameInfo"/> with the newly specified X and Y.
        /// </returns>
        public FdsChartDataNameInfo With(string x = null, string y = null)
        {
            // Null keeps the current value, so With cannot clear a name; an empty string still
            // reaches the constructor and fails its check.
            return new FdsChartDataNameInfo(x ?? this.X, y ?? this.Y);
        }
    }
}
