using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using Newtonsoft.Json;

using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Utilities;


namespace BelreVo.Platform.Application.ICS.Model {
    
    /// <summary>
    /// Two point drawing data class for drawing data which are two point.
    /// </summary>
    public class TwoPointTickerBasedDrawingData : BaseDrawingData, IDateTimeAwareTool {

        /// <summary>
        /// Configuration Option key ids used by two point format drawings.
        /// </summary>
        public const string FirstPointId = "FirstPoint";
        public const string SecondPointId = "SecondPoint";

        DataType _dateDataType = DataType.Date;

        /// <summary>
        /// Creates a new instance of the <see cref="TwoPointTickerBasedDrawingData" /> class.
        /// </summary>
        protected TwoPointTickerBasedDrawingData() {
            // Runs after the base constructor has added BASEDATA, so the instance carries both
            // keys.
            _versionNumbers.Add(VersionKey, VersionNum);
        }

        /// <summary>
        /// Creates a new instance of the <see cref="TwoPointTickerBasedDrawingData" /> class.
        /// </summary>
        /// <param name="twoPointTickerBasedDrawingData">The TwoPointTickerBasedDrawingData.</param>
        public TwoPointTickerBasedDrawingData(TwoPointTickerBasedDrawingData twoPointTickerBasedDrawingData) : base(twoPointTickerBasedDrawingData) {
            // The date type is copied first, so the dates below are stored with the source's type.
            _dateDataType = twoPointTickerBasedDrawingData._dateDataType;
            // The date is copied before the value; each setter rebuilds the point from the other
            // half already stored, so both halves survive the copy.
            UtcFirstDateTime = twoPointTickerBasedDrawingData.UtcFirstDateTime;
            UtcSecondDateTime = twoPointTickerBasedDrawingData.UtcSecondDateTime;
            FirstValue = twoPointTickerBasedDrawingData.FirstValue;
            SecondValue = twoPointTickerBasedDrawingData.SecondValue;

            // NOTE: The version number should always be reset to the latest version number of the implementing class,
            // we have no need to preserve anything from previous versions.
            _versionNumbers.Add(VersionKey, VersionNum);
        }

        /// <summary>
        /// Determines whether the specified other is equal to this instance.
        /// </summary>
        /// <param name="bdd">The Base Drawing Data.</param>
        /// <returns></returns>
        public override bool IsEqualTo(BaseDrawingData bdd) {
            // Any type that is not this class or derived from it is unequal; base.IsEqualTo then
            // enforces the exact runtime type.
            var other = bdd as TwoPointTickerBasedDrawingData;

            if (other == null) {
                return false;
            }

            return base.IsEqualTo(other) &&
                   UtcFirstDateTime == other.UtcFirstDateTime &&
                   UtcSecondDateTime == other.UtcSecondDateTime &&
                   this.FirstValue.AlmostEqualOrBothNaN( other.FirstValue ) && 
                   this.SecondValue.AlmostEqualOrBothNaN( other.SecondValue ) &&
                   PinnedSeries == other.PinnedSeries;
        }

        /// <summary>
        /// Determines a data id for this instance of <see cref="TwoPointTickerBasedDrawingData" />
        /// </summary>
        /// <returns>The data id.</returns>
        public override int GetDataId() {
            unchecked {
                var hashCode = base.GetDataId();
                // Hashes the Julian doubles rather than the DateTime values, and includes
                // PinnedSeries, which IsEqualTo also compares.
                hashCode = (hashCode * 397) ^ FirstDate.GetHashCode();
                hashCode = (hashCode * 397) ^ SecondDate.GetHashCode();
                hashCode = (hashCode * 397) ^ FirstValue.GetHashCode();
                hashCode = (hashCode * 397) ^ SecondValue.GetHashCode();
                hashCode = (hashCode * 397) ^ (PinnedSeries != null ? PinnedSeries.GetHashCode() : 0);
                return hashCode;
            }
        }
        
        /// <summary>
        /// Version number for validation.
        /// </summary>
        public static string VersionKey {
            get {
                return "TWOPOINTDATA";
            }
        }

        /// <summary>
        /// Version pair number
        /// </summary>
        public static int VersionNum {
            get {
                return 3;
            }
        }

        /// <summary>
        /// Determines if this chart data supports custom attributes.
        /// </summary>
        /// <returns>True if this chart supports custom attributes, false if not.</returns>
        public override bool SupportsCustomAttributes() {
            return true;
        }
        
        /// <summary>
        /// Gets or sets the first date as a julian.
        /// </summary>
        /// <value>The first date.</value>
        [JsonProperty( "FIRSTDATE" )]
        public virtual double FirstDate {
            get {
                // NaConvert turns the conversion result into a plain double for JSON; an unset
                // point reads as the Julian zero date.
                return NaConvert.Convert<double>( UtcFirstDateTime.ToAlvatecChartJulianDecimal() );
            }
            protected set {
                UtcFirstDateTime = value.UtcFromAlvatecChartJulianDecimal();
            }
        }

        /// <summary>
        /// Gets or sets the second date as a julian.
        /// </summary>
        /// <value>The second date.</value>
        [JsonProperty( "SECONDDATE" )]
        public virtual double SecondDate {
            get {
                return NaConvert.Convert<double>( UtcSecondDateTime.ToAlvatecChartJulianDecimal() );
            }
            protected set {
                UtcSecondDateTime = value.UtcFromAlvatecChartJulianDecimal();
            }
        }

       /// <summary>
       /// Gets or sets the first value.
       /// </summary>
       /// <value>The first value.</value>
       [JsonProperty( "FIRSTVALUE" )]
       public virtual double FirstValue {
            get {
                // Value and date share one configuration option per point, so reading either half
                // goes through this lookup.
                var fetchResult = _configurationOptions.GetById( FirstPointId );
                if(fetchResult == null) {
                    // A missing option, a wrong payload type or a non-double Y component all read
                    // as 0.
                    return 0;
                }

                var value = fetchResult.Value as DataPointWithDataTypes;
                if(value == null) {
                    return 0;
                }

                var dataPoint = value.Y as DataPointComponent<double>;
                return dataPoint != null ? dataPoint.Value : 0;
            }
            set {
                var y = DataPointComponentFactory.CreateDataPointComponent( value, DataType.Float );
                // The current first date is read back and stored with the new value, because
                // AddOrUpdate replaces the whole point.
                var result = new DataPointWithDataTypes( DataPointComponentFactory.CreateDataPointComponent( UtcFirstDateTime, GetDateDataType() ), y );
                // The descriptor takes the current ToolType; changing ToolType afterwards leaves
                // existing options with the old one.
                var option = new ConfigurationOption<DataPointWithDataTypes>( new ConfigurationOptionDescriptor( FirstPointId, ToolType, ConfigurationOptionType.DataPointComponentWithDataTypes ), result );
                _configurationOptions.AddOrUpdate( option );
            }
        }

       /// <summary>
       /// Gets or sets the second value.
       /// </summary>
       /// <value>The second value.</value>
        [JsonProperty( "SECONDVALUE" )]
        public virtual double SecondValue {
            get {
                var fetchResult = _configurationOptions.GetById( SecondPointId );
                if( fetchResult == null ) {
                    return 0;
                }

                var value = fetchResult.Value as DataPointWithDataTypes;
                if( value == null ) {
                    return 0;
                }

                var dataPoint = value.Y as DataPointComponent<double>;
                return dataPoint != null ? dataPoint.Value : 0;
            }
            set {
                var y = DataPointComponentFactory.CreateDataPointComponent( value, DataType.Float );
                // Same pairing as FirstValue: keeps the stored second date while replacing the
                // value.
                var result = new DataPointWithDataTypes( DataPointComponentFactory.CreateDataPointComponent( UtcSecondDateTime, GetDateDataType() ), y );
                var option = new ConfigurationOption<DataPointWithDataTypes>( new ConfigurationOptionDescriptor( SecondPointId, ToolType, ConfigurationOptionType.DataPointComponentWithDataTypes ), result );
                _configurationOptions.AddOrUpdate( option );
            }
        }

        /// <summary>
        /// Gets or sets the name of the series the drawing is pinned to.
        /// </summary>
        [JsonProperty( "PINNEDSERIES" )]
        public virtual string PinnedSeries {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the UTC first date time.
        /// </summary>
        /// <value>The UTC first date time.</value>
        public DateTime UtcFirstDateTime {
            get {
                var fetchResult = _configurationOptions.GetById( FirstPointId );
                if( fetchResult == null ) {
                    // With no stored point the date reads as the Julian zero date, not
                    // DateTime.MinValue.
                    return 0d.UtcFromAlvatecChartJulianDecimal();
                }

                var value = fetchResult.Value as DataPointWithDataTypes;
                if( value == null ) {
                    return 0d.UtcFromAlvatecChartJulianDecimal();
                }

                var dataPoint = value.X as DataPointComponent<DateTime>;

			    return dataPoint != null ? dataPoint.Value : 0d.UtcFromAlvatecChartJulianDecimal();
            }
            set {
                var x = DataPointComponentFactory.CreateDataPointComponent( value, GetDateDataType() );
                // Reads the current value first so replacing the option does not reset it to 0.
                var y = DataPointComponentFactory.CreateDataPointComponent( FirstValue, DataType.Float );
                var result = new DataPointWithDataTypes( x, y );
                var option = new ConfigurationOption<DataPointWithDataTypes>( new ConfigurationOptionDescriptor( FirstPointId, ToolType, ConfigurationOptionType.DataPointComponentWithDataTypes ), result );
                _configurationOptions.AddOrUpdate( option );
            }
        }

        /// <summary>
        /// Gets or sets the UTC second date time.
        /// </summary>
        /// <value>The UTC second date time.</value>
        public DateTime UtcSecondDateTime {
            get {
                var fetchResult = _configurationOptions.GetById( SecondPointId );
                if( fetchResult == null ) {
                    return 0d.UtcFromAlvatecChartJulianDecimal();
                }

                var value = fetchResult.Value as DataPointWithDataTypes;
                if( value == null ) {
                    return 0d.UtcFromAlvatecChartJulianDecimal();
                }

                var dataPoint = value.X as DataPointComponent<DateTime>;
			    return dataPoint != null ? dataPoint.Value : 0d.UtcFromAlvatecChartJulianDecimal();
            }
            set {
                // The date is stored with the current date data type, so calling SetDateDataType
                // later does not convert existing points.
                var x = DataPointComponentFactory.CreateDataPointComponent( value, GetDateDataType() );
                // Preserves the stored second value, which would otherwise be lost when the option
                // is replaced.
                var y = DataPointComponentFactory.CreateDataPointComponent( SecondValue, DataType.Float );
                var result = new DataPointWithDataTypes( x, y );
                var option = new ConfigurationOption<DataPointWithDataTypes>( new ConfigurationOptionDescriptor( SecondPointId, ToolType, ConfigurationOptionType.DataPointComponentWithDataTypes ), result );
                _configurationOptions.AddOrUpdate( option );
             }
        }

        /// <summary>
        /// Gets the date data type.
        /// </summary>
        /// <returns></returns>
        public DataType GetDateDataType() {
	        Contract.Ensures(Contract.Result<DataType>() == DataType.Date || Contract.Result<DataType>() == DataType.DateTime);
	        DataType dataType = _dateDataType;
	        return dataType;
        }

		/// <summary>
		/// Sets the date data type.
		/// </summary>
		/// <param name="dataType">Type of the data.</param>
		public void SetDateDataType(DataType dataType) {
			// Only Date and DateTime are allowed, matching what GetDateDataType guarantees to
			// return.
			Contract.Requires(dataType == DataType.Date || dataType == DataType.DateTime);
			_dateDataType = dataType;
		}

		/// <summary>
		/// Gets a dictionary that maps a string id to facilitate scope based lookup, allowing drawing tools to use
		/// a data point as a configuration option for cases that have multiple datapoints.
		/// </summary>
		/// <returns>A new instance holding a mapping from an ID to a date data point</returns>
		public virtual Dictionary< string, DrawingToolDateTimeReferenceWrapper> GetDateDataPointMapping() {
			Contract.Ensures(Contract.Result<Dictionary< string, DrawingToolDateTimeReferenceWrapper>>() != null);
			Contract.Ensures(Contract.Result<Dictionary< string, DrawingToolDateTimeReferenceWrapper>>().Any());
			// Keys match the JSON property names; each wrapper holds the date at build time plus a
			// setter that writes back through the property, so later writes replace the stored
			// point.
			var map = new Dictionary< string, DrawingToolDateTimeReferenceWrapper > {
		                                                                               {"FIRSTDATE", new DrawingToolDateTimeReferenceWrapper( UtcFirstDateTime, dateTime => UtcFirstDateTime = dateTime )},
		                                                                               {"SECONDDATE", new DrawingToolDateTimeReferenceWrapper( UtcSecondDateTime, dateTime => UtcSecondDateTime = dateTime )}
		                                                                           };
			return map;
		}
    }
}
