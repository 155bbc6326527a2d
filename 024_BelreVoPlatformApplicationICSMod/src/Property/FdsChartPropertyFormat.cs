namespace BelreVo.Platform.Application.ICS.Model.Property {
    using System;

    /// <summary>
    /// The FDSChart property format.
    /// </summary>
    public class FdsChartPropertyFormat {
        /// <summary>
        /// Initializes a new instance of the <see cref="FdsChartPropertyFormat"/> class.
        /// </summary>
        public FdsChartPropertyFormat() {
            // Two decimal places by default, so a value of 3.14159 is shown as 3.14; empty date
            // and time formats leave the format unset.
            DecimalPlaces = 2;
            DateFormat = string.Empty;
            TimeFormat = string.Empty;
            // Defaults to the zone of the machine running the app, so the same data can show
            // different times on different machines.
            TimeZone = TimeZoneInfo.Local;
        }

        /// <summary>
        /// Gets or sets the number of decimal points for formatting data.
        /// </summary>
        public int DecimalPlaces { get; set; }

        /// <summary>
        /// Gets or sets the date format for data.
        /// </summary>
        public string DateFormat { get; set; }

        /// <summary>
        /// Gets or sets the time format for data.
        /// </summary>
        public string TimeFormat { get; set; }

        /// <summary>
        /// Gets or sets the timezone for formatting data.
        /// </summary>
        public TimeZoneInfo TimeZone { get; set; }
    }
}
