using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Encapsulates the concept of date formatting that is defined externally to the ICS model and control.  The external
    /// source provides directions to format date values in particular ways for axis labels and export operations.
    /// </summary>
    public struct DateFormatInfo
    {
        /// <summary>
        /// Default uses "yyyyMMdd" for every format, e.g. 5 March 2020 prints as 20200305.
        /// </summary>
        public static readonly DateFormatInfo Default = new DateFormatInfo("Default", yyyyMMdd, yyyyMMdd, yyyyMMdd, yyyyMMdd);

        /// <summary>
        /// The const is usable in the static field above regardless of declaration order, because
        /// constants need no runtime initialization.
        /// </summary>
        private const string yyyyMMdd = "yyyyMMdd";

        #region private members
        private readonly string _name;
        private readonly string _formatString;
        private readonly string _chartFormatString;
        private readonly string _chartAxisString;
        private readonly string _dotNetFormatString;
        #endregion
        #region properties
        public string Name { get { return _name; } }
        /// <summary>
        /// FormatString is stored but only readable inside the struct.
        /// </summary>
        private string FormatString { get { return _formatString; } }
        public string ChartFormatString { get { return _chartFormatString; } }
        public string ChartAxisString { get { return _chartAxisString; } }
        public string DotNetFormatString { get { return _dotNetFormatString; } }
        #endregion
        /// <summary>
        /// Maps host information into the chart kernel-oriented format.
        /// </summary>
        /// <param name="hostInfo">Information related to an operation that exists outside the chart kernel.</param>
        public DateFormatInfo(BelreVo.Platform.ApplicationInterface.HostDateFormatInfo hostInfo)
        {
            // Host values are copied without null checks, unlike the other constructor, which
            // requires every string to be non-null.
            Contract.Requires(null != hostInfo);
            _name = hostInfo.Name;
            _formatString = hostInfo.FormatString;
            _chartFormatString = hostInfo.ChartFormatString;
            _chartAxisString = hostInfo.ChartAxisString;
            _dotNetFormatString = hostInfo.DotNetFormatString;
        }
        /// <summary>
        /// As a struct, default(DateFormatInfo) bypasses these checks and leaves every string null.
        /// </summary>
        public DateFormatInfo(string name, string formatString, string chartFormatString, string chartAxisString, string dotNetFormatString)
        {
            Contract.Requires(name != null);
            Contract.Requires(formatString != null);
            Contract.Requires(chartFormatString != null);
            Contract.Requires(chartAxisString != null);
            Contract.Requires(dotNetFormatString != null);

            _name = name;
            _formatString = formatString;
            _chartFormatString = chartFormatString;
            _chartAxisString = chartAxisString;
            _dotNetFormatString = dotNetFormatString;
        }
    }
}
