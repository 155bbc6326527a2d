using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.General.Serialization;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Utilities;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Xml.Serialization;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using BelreVo.Platform.Application.ICS.IcsChartTemplateLib;
using log4net;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    ///     The TrendlineData class is used to access all the information about the tool. It can be populated by
    ///     the serialized data
    /// </summary>
    public class TrendlineData : TwoPointTickerBasedDrawingData
    {
        /// <summary>
        /// Copies the stretch direction, slope and intraday flag on top of what the base copy takes.
        /// </summary>
        public TrendlineData(TrendlineData trendData) : base(trendData)
        {
            ToolType = DrawingTools.Trendlines;
            StretchDirection = trendData.StretchDirection;
            Slope = trendData.Slope;
            IsIntraday = trendData.IsIntraday;
            // Records this type's version under its own key next to the keys added by base types.
            // Each level of the hierarchy contributes one entry.
            _versionNumbers.Add(VersionKey, VersionNum);
        }

        public TrendlineData()
        {
            ToolType = DrawingTools.Trendlines;
            _versionNumbers.Add(VersionKey, VersionNum);
        }

        /// <summary>
        /// Puts the two anchors in time order. The date and the value are swapped together so each
        /// price stays with its own date. Equal dates are left unchanged.
        /// </summary>
        public override void ValidateAndCorrect()
        {
            // Make sure the end date is > the start date 
            if (SecondDate < FirstDate)
            {
                var tempDate = SecondDate;
                SecondDate = FirstDate;
                FirstDate = tempDate;

                var tempValue = SecondValue;
                SecondValue = FirstValue;
                FirstValue = tempValue;
            }
        }

        /// <summary>
        /// Only another TrendlineData can compare equal. Slope is compared with a tolerance in
        /// which two NaN slopes also match, because a plain == would treat a NaN slope as unequal
        /// to itself.
        /// </summary>
        public override bool IsEqualTo(BaseDrawingData bdd)
        {
            var other = bdd as TrendlineData;
            if (other == null)
            {
                return false;
            }

            return base.IsEqualTo(other) &&
                   IsStretched == other.IsStretched &&
                   Slope.AlmostEqualOrBothNaN(other.Slope) &&
                   IsIntraday == other.IsIntraday;
        }

        /// <summary>
        /// Combines the base id with this type's fields using the usual multiply-by-397-then-XOR
        /// mix, so the order of the terms changes the result. Two slopes that IsEqualTo treats as
        /// nearly equal can still hash differently.
        /// </summary>
        public override int GetDataId()
        {
            return ((((((base.GetDataId() * 397 ^ Slope.GetHashCode()) * 397 ^ IsIntraday.GetHashCode()) * 397 ^
                       IsStretched.GetHashCode()) * 397 ^ FirstDate.GetHashCode()) * 397 ^
                     SecondDate.GetHashCode()) * 397 ^ FirstValue.GetHashCode()) * 397 ^
                   SecondValue.GetHashCode();
        }

        #region Public Properties

        /// <summary>
        /// Hides the base key so that each type registers its own version entry under the tool's
        /// description.
        /// </summary>
        public new static string VersionKey => DrawingTools.Trendlines.GetDescription();

        public new static int VersionNum => 2;

        /// <summary>
        ///     Gets or sets the slope of the trendline.
        /// </summary>
        [JsonProperty("SLOPE")]
        public double Slope { get; set; }

        /// <summary>
        ///     Gets or sets whether the trendline is intraday.
        /// </summary>
        [JsonProperty("INTRADAY")]
        public bool IsIntraday { get; set; }

        /// <summary>
        ///     Gets or sets whether the trendline is extended in both directions.
        /// </summary>
        [JsonProperty("ACROSS_CHART")]
        [JsonConverter(typeof(BoolToIntJsonConverter))]
        public bool IsStretched
        {
            get => StretchDirection == Model.Drawings.ExtendLineDirection.Both;
            set => StretchDirection = (value) ? Model.Drawings.ExtendLineDirection.Both : Model.Drawings.ExtendLineDirection.None;
        }

        /// <summary>
        /// Kept in the configuration options instead of a field, so it travels with the other
        /// options. When the option is missing the value is None. An option that cannot be
        /// translated throws.
        /// </summary>
        public Model.Drawings.ExtendLineDirection StretchDirection {
            get {
                var option = _configurationOptions.GetById("ExtendLineDirection");
                if (option == null)
                {
                    return ExtendLineDirection.None;
                }

                return ConfigurationOption.TranslateOptionOrThrow<ExtendLineDirection>(option).Value;
            }
            set {
                var extendLineDirection = new ConfigurationOption<Model.Drawings.ExtendLineDirection>(
                    new ConfigurationOptionDescriptor("ExtendLineDirection", ToolType,
                        ConfigurationOptionType.ExtendLineDirection), value);

                // Replaces any existing entry with the id "ExtendLineDirection", so repeated sets
                // leave a single option.
                _configurationOptions.AddOrUpdate(extendLineDirection);
            }
        }
        
        /// <summary>
        ///     Gets or sets the date the chart begins its display.
        /// </summary>
        [JsonProperty("STARTDATE")]
        public override double FirstDate
        {
            get => base.FirstDate;
            protected set => base.FirstDate = value;
        }

        /// <summary>
        ///     Gets or sets the date the chart stops its display.
        /// </summary>
        [JsonProperty("ENDDATE")]
        public override double SecondDate
        {
            get => base.SecondDate;
            protected set => base.SecondDate = value;
        }

        /// <summary>
        ///     Gets or sets the start value.
        /// </summary>
        [JsonProperty("STARTVALUE")]
        public override double FirstValue
        {
            get => base.FirstValue;
            set => base.FirstValue = value;
        }

        /// <summary>
        ///     Gets or sets the end value to be displayed.
        /// </summary>
        [JsonProperty("ENDVALUE")]
        public override double SecondValue
        {
            get => base.SecondValue;
            set => base.SecondValue = value;
        }

        
        /// <summary>
        /// Each entry holds the current UTC date and a setter. Re-anchoring code can then move the
        /// start and end points through the keys "STARTDATE" and "ENDDATE", which match the JSON
        /// property names.
        /// </summary>
        public override Dictionary<string, DrawingToolDateTimeReferenceWrapper> GetDateDataPointMapping()
        {
            Contract.Ensures(Contract.Result<Dictionary<string, DrawingToolDateTimeReferenceWrapper>>() != null);
            Contract.Ensures(Contract.Result<Dictionary<string, DrawingToolDateTimeReferenceWrapper>>().Any());
            var output = new Dictionary<string, DrawingToolDateTimeReferenceWrapper>
            {
                    {"STARTDATE", new DrawingToolDateTimeReferenceWrapper(UtcFirstDateTime, dateTime => UtcFirstDateTime = dateTime)},
                    {"ENDDATE", new DrawingToolDateTimeReferenceWrapper(UtcSecondDateTime, dateTime => UtcSecondDateTime = dateTime)},

            };
            return output;
        }


        #endregion
    }

    /// <summary>
    ///     The FibonacciRetracementsData class is used to access all the information about the tool. It can be populated by
    ///     the serialized data
    /// </summary>
    public class FibonacciRetracementsData : TwoPointTickerBasedDrawingData
    {
        #region Constructor

        public FibonacciRetracementsData()
        {
            ToolType = DrawingTools.FibonacciRetracements;
            _versionNumbers.Add(VersionKey, VersionNum);
        }
        #endregion

        #region Public Properties

        public new static string VersionKey => DrawingTools.FibonacciRetracements.GetDescription();

        public new static int VersionNum => 2;

        /// <summary>
        ///     Gets or sets whether the retracements are stretched.
        /// </summary>
        [JsonProperty("STRETCHED")]
        [JsonConverter(typeof(BoolToIntJsonConverter))]
        public bool IsStretched { get; set; }

        #endregion
    }

    /// <summary>
    ///     The FibonacciArcData class is used to access all the information about the tool. It can be populated by
    ///     the serialized data
    /// </summary>
    public class FibonacciArcData : TwoPointTickerBasedDrawingData
    {
        #region Constructor

        public FibonacciArcData()
        {
            ToolType = DrawingTools.FibonacciArc;
        }

        #endregion
    }

    /// <summary>
    ///     The FibonacciTimeData class is used to access all the information about the tool. It can be populated by
    ///     the serialized data
    /// </summary>
    public class FibonacciTimeData : TwoPointTickerBasedDrawingData
    {
        #region Constructor

        public FibonacciTimeData()
        {
            ToolType = DrawingTools.FibonacciTime;
        }

        #endregion
    }

    /// <summary>
    ///     The FibonacciFanData class is used to access all the information about the tool. It can be populated by
    ///     the serialized data
    /// </summary>
    public class FibonacciFanData : TwoPointTickerBasedDrawingData
    {
        #region Constructor

        public FibonacciFanData()
        {
            ToolType = DrawingTools.FibonacciFan;
        }

        #endregion
    }

    /// <summary>
    ///     The GannFanData class is used to access all the information about the drawing tool. 
    /// </summary>
    public class GannFanData : TwoPointTickerBasedDrawingData
    {
        #region Constructor

        public GannFanData()
        {
            ToolType = DrawingTools.GannFan;
        }

        #endregion
    }

    /// <summary>
    ///     The PriceChangeToolData class is used to access all the information about the tool. It can be populated by
    ///     the serialized data
    /// </summary>
    public class PriceChangeToolData : TwoPointTickerBasedDrawingData
    {
        #region Constructor

        public PriceChangeToolData()
        {
            ToolType = DrawingTools.PriceChangeTool;
        }

        #endregion
    }

    /// <summary>
    ///     The CircleData class is used to access all the information about the tool. It can be populated by
    ///     the serialized data
    /// </summary>
    public class CircleData : TwoPointTickerBasedDrawingData
    {
        #region Constructor

        public CircleData()
        {
            ToolType = DrawingTools.Circle;
        }

        #endregion
    }

    /// <summary>
    ///     The RectangleData class is used to access all the information about the tool. It can be populated by
    ///     the serialized data
    /// </summary>
    public class RectangleData : TwoPointTickerBasedDrawingData
    {
        #region Constructor

        public RectangleData()
        {
            ToolType = DrawingTools.Rectangle;
        }

        #endregion
    }

    /// <summary>
    ///     The ArrowData class is used to access all the information about the tool. It can be populated by
    ///     the serialized data
    /// </summary>
    public class ArrowData : TwoPointTickerBasedDrawingData
    {
        #region Constructor

        public ArrowData()
        {
            ToolType = DrawingTools.Arrow;
        }

        #endregion
    }

    /// <summary>
    /// Base type for tools anchored at one date and value. Both are stored as configuration options
    /// under ValueId and UtcDateTimeId rather than in fields.
    /// </summary>
    public class SinglePointTickerBasedDrawingData : BaseDrawingData, IDateTimeAwareTool
    {
        public const string ValueId = "SinglePointValueId";
        public const string UtcDateTimeId = "SinglePointDateTimeId";


        private DataType _dateDataType = DataType.Date;

        public SinglePointTickerBasedDrawingData()
        {
            _versionNumbers.Add(VersionKey, VersionNum);
        }

        #region Version Info

        public static string VersionKey => "SINGLEPOINTDATA";

        public static int VersionNum => 2;

        #endregion

        public override bool SupportsCustomAttributes()
        {
            return true;
        }

        #region equality/hash helpers

        /// <summary>
        /// Date compares the Julian-decimal form exactly, while Value uses a tolerance. The axis is
        /// read from bdd, which is the same object as other.
        /// </summary>
        public override bool IsEqualTo(BaseDrawingData bdd)
        {
            var other = bdd as SinglePointTickerBasedDrawingData;
            if (other == null)
            {
                return false;
            }

            return base.IsEqualTo(other) &&
                   Date == other.Date &&
                   Value.AlmostEqualOrBothNaN(other.Value) && 
                   RawFdsChartAxis == bdd.RawFdsChartAxis;
        }

        public override int GetDataId()
        {
            return ((base.GetDataId() * 397 ^
                     Date.GetHashCode()) * 397 ^
                    Value.GetHashCode()) * 397 ^
                   RawFdsChartAxis.GetHashCode();
        }

        #endregion

        #region Public Properties

        /// <summary>
        /// Private, but serialized as "DATE". It converts between the stored UTC DateTime and a
        /// chart Julian decimal, and deserialization goes through the setter.
        /// </summary>
        [JsonProperty("DATE")]
        private double Date
        {
            get => NaConvert.Convert<double>(UtcDateTime.ToAlvatecChartJulianDecimal());
            set => UtcDateTime = DateTimeExtensions.UtcFromAlvatecChartJulianDecimal(value);
        }

        [JsonProperty("VALUE")]
        public double Value
        {
            // Returns 0.0 both when the option is missing and when it holds a component of a
            // different type, so those two cases can't be told apart here.
            get
            {
                var value = _configurationOptions.GetById(ValueId);
                if (value == null)
                {
                    return 0.0;
                }

                var comp = value.Value as DataPointComponent<double>;
                if (comp != null)
                {
                    return comp.Value;
                }

                return 0.0;
            }
            set
            {
                var comp = DataPointComponentFactory.CreateDataPointComponent(value, DataType.Float);
                var hc = new ConfigurationOption<DataPointComponent>(new ConfigurationOptionDescriptor(ValueId,
                        ToolType, ConfigurationOptionType.DataPointComponent),
                    comp);

                _configurationOptions.AddOrUpdate(hc);
            }
        }

        /// <summary>
        ///     The point in time used to get the value in the chart
        /// </summary>
        public DateTime UtcDateTime
        {
            get
            {
                // When there is no date option, or it holds a component of a different type, the
                // result is the DateTime for Julian decimal 0.0.
                var date = _configurationOptions.GetById(UtcDateTimeId);
                if (date == null)
                {
                    return DateTimeExtensions.UtcFromAlvatecChartJulianDecimal(0.0);
                }

                if (date.Value is DataPointComponent<DateTime> comp)
                {
                    return comp.Value;
                }

                return DateTimeExtensions.UtcFromAlvatecChartJulianDecimal(0.0);
            }
            set
            {
                // The component is created with the current date data type. Calling
                // SetDateDataType afterwards does not change a date that is already stored until
                // it is set again.
                var comp = DataPointComponentFactory.CreateDataPointComponent(value, GetDateDataType());
                var hc = new ConfigurationOption<DataPointComponent>(new ConfigurationOptionDescriptor(
                        UtcDateTimeId,
                        ToolType, ConfigurationOptionType.DataPointComponent),
                    comp);

                _configurationOptions.AddOrUpdate(hc);
            }
        }

        /// <summary>
        /// The contract limits the result to Date or DateTime, and the field defaults to Date.
        /// </summary>
        public DataType GetDateDataType()
        {
            Contract.Ensures(Contract.Result<DataType>() == DataType.Date || Contract.Result<DataType>() == DataType.DateTime);
            return _dateDataType;
        }

        public void SetDateDataType(DataType dataType)
        {
            Contract.Requires(dataType == DataType.Date || dataType == DataType.DateTime);
            _dateDataType = dataType;
        }

        /// <summary>
        /// Only one point, with the key "DATE", which matches the JSON name of the date property.
        /// </summary>
        public Dictionary<string, DrawingToolDateTimeReferenceWrapper> GetDateDataPointMapping()
        {
            Contract.Ensures(Contract.Result<Dictionary<string, DrawingToolDateTimeReferenceWrapper>>() != null);
            Contract.Ensures(Contract.Result<Dictionary<string, DrawingToolDateTimeReferenceWrapper>>().Any());
            var output = new Dictionary<string, DrawingToolDateTimeReferenceWrapper>
            {
                    {"DATE", new DrawingToolDateTimeReferenceWrapper(UtcDateTime, dateTime => UtcDateTime = dateTime)},

            };
            return output;
        }

        #endregion
    }

    /// <summary>
    ///     The TextBoxData class is used to access all the information about the drawing tool. It can be populated by the
    ///     serialized data
    /// </summary>
    public class TextBoxData : SinglePointTickerBasedDrawingData
    {
        public const string TextContentId = "TextContent";

        #region Constructor

        /// <summary>
        /// Sets placeholder text. A deserialized Text replaces it through the same option.
        /// </summary>
        public TextBoxData()
        {
            ToolType = DrawingTools.TextBox;
            Text = "Double-click to edit text.\nRight-click to edit options.";
            _versionNumbers.Add(VersionKey, VersionNum);
        }

        #endregion
        #region Version Info

        public new static string VersionKey => DrawingTools.TextBox.GetDescription();

        public new static int VersionNum => 2;
        #endregion

        #region Equals methods

        public override bool IsEqualTo(BaseDrawingData bdd)
        {
            var other = bdd as TextBoxData;
            if (other == null)
            {
                return false;
            }

            return base.IsEqualTo(other) &&
                   Text == other.Text;
        }

        #endregion
        #region Hash code

        /// <summary>
        /// Text is never null through the getter, because a missing option or a null text gives an
        /// empty string.
        /// </summary>
        public override int GetDataId()
        {
            return (base.GetDataId() * 397 ^ Text.GetHashCode());
        }

        #endregion

        #region Overrides of BaseDrawingData

        public override bool SupportsCustomAttributes()
        {
            return true;
        }

        #endregion

        #region Public Properties

        [JsonProperty("TEXT")]
        public string Text
        {
            get
            {
                var text = _configurationOptions.GetById(TextContentId);
                if (text == null)
                {
                    return string.Empty;
                }

                var comp = text.Value as DataPointComponent<string>;
                if (comp != null)
                {
                    return comp.Value ?? string.Empty;
                }

                return string.Empty;
            }
            set
            {
                // The descriptor uses DrawingTools.TextBox directly rather than ToolType, so
                // subclasses still store the text under the TextBox tool.
                var comp = DataPointComponentFactory.CreateDataPointComponent(value, DataType.String);
                var hc = new ConfigurationOption<DataPointComponent>(
                    new ConfigurationOptionDescriptor(TextContentId,
                        DrawingTools.TextBox, ConfigurationOptionType.DataPointComponent), comp);

                _configurationOptions.AddOrUpdate(hc);
            }
        }

        #endregion
    }
}
