/*
 * Drawing data for a series tool anchored at two moments, a first point and a last point. Each
 * point is stored as a DateTime data point component in the inherited _configurationOptions, under
 * FirstPointId or LastPointId. The double properties FirstPoint and LastPoint are what JSON sees;
 * they convert to and from those DateTimes on every access. MovableSeriesUpgradeHelper fills the
 * points from older CUSTOMATTRIBUTES strings. GetDateDataPointMapping exposes both points with
 * write-back callbacks. Set the date data type before writing points, because each write builds
 * its component from the type current at that moment.
 */
using BelreVo.Platform.Application.ICS.Extensions;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Model.Drawings.ConfigurationOptions;
using BelreVo.Platform.Application.ICS.Utilities;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.Drawings;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class MovableSeriesDrawingData : SeriesDrawingData, IDateTimeAwareTool
    {
        public const string FirstPointId = "FirstPoint";

        public const string LastPointId = "LastPoint";

        #region Private Members

        /// <summary>
        /// Read by GetDateDataType each time a point is written, so changing it later does not
        /// convert components that are already stored.
        /// </summary>
        private DataType _dataType = DataType.Date;

        #endregion

        #region Constructor

        public MovableSeriesDrawingData()
        {
            // Registers this level's version under its own key, so the inherited version table
            // holds one entry per level of the class chain.
            _versionNumbers.Add(VersionKey, VersionNum);
        }

        #endregion

        #region Overrides

        public override bool IsEqualTo(BaseDrawingData bdd)
        {
            // Any other drawing type, or null, fails this cast and so is never equal; subclasses
            // still pass the cast.
            var movable = bdd as MovableSeriesDrawingData;
            if (movable == null)
            {
                return false;
            }

            // AlmostEqualOrBothNaN is used instead of ==, because a plain == on a NaN point would
            // never match.
            return base.IsEqualTo(movable)
                   && FirstPoint.AlmostEqualOrBothNaN(movable.FirstPoint)
                   && LastPoint.AlmostEqualOrBothNaN(movable.LastPoint);
        }

        /// <summary>
        /// Provides an "ID" that can be used to see if two objects
        /// are the same without comparing each field
        /// </summary>
        /// <returns>An int that should be unique for every unique object</returns>
        public override int GetDataId()
        {
            unchecked
            {
                // Multiplication binds tighter than ^, so this is ((base*397) ^ hFirst)*397 ^
                // hLast. For example, base 1 with both hashes 0 gives 397*397 = 157609. The
                // unchecked block makes overflow wrap instead of throwing.
                return (base.GetDataId() * 397 ^ FirstPoint.GetHashCode()) * 397 ^ LastPoint.GetHashCode();
            }
        }

        public override bool SupportsCustomAttributes()
        {
            return true;
        }

        #endregion

        #region Properties

        public static string VersionKey
        {
            get { return "MOVABLESERIESBASE"; }
        }

        /// <summary>
        /// MovableSeriesUpgradeHelper compares stored data against this value, so JSON saved with a
        /// version below 3 is upgraded.
        /// </summary>
        public static int VersionNum
        {
            get { return 3; }
        }

        /// <summary>
        /// Json.NET can call the private setter because of [JsonProperty]. On load, the value
        /// therefore flows through UtcFirstPointDateTime into the configuration options and is not
        /// kept as a separate field.
        /// </summary>
        [JsonProperty("FIRSTPOINT")]
        public double FirstPoint
        {
            get
            {
                return NaConvert.Convert<double>(UtcFirstPointDateTime.ToAlvatecChartJulianDecimal());
            }
            private set
            {
                UtcFirstPointDateTime = value.UtcFromAlvatecChartJulianDecimal();
            }
        }

        [JsonProperty("LASTPOINT")]
        public double LastPoint
        {
            get
            {
                return NaConvert.Convert<double>(UtcLastPointDateTime.ToAlvatecChartJulianDecimal());
            }
            private set
            {
                UtcLastPointDateTime = value.UtcFromAlvatecChartJulianDecimal();
            }
        }

        public DateTime UtcFirstPointDateTime
        {
            get
            {
                // A missing option and an option holding some other component type both fall back
                // to the DateTime converted from 0D.
                ConfigurationOption configurationOption = _configurationOptions.GetById(FirstPointId);

                if (configurationOption == null)
                {
                    return 0D.UtcFromAlvatecChartJulianDecimal();
                }
                var pointComponent = configurationOption.Value as DataPointComponent<DateTime>;

                if (pointComponent != null)
                {
                    return pointComponent.Value;
                }
                return 0D.UtcFromAlvatecChartJulianDecimal();
            }
            set
            {
                // AddOrUpdate replaces any existing FirstPoint option, so repeated writes keep a
                // single entry. The component's type comes from GetDateDataType at the moment of
                // the write.
                DataPointComponent pointComponent = DataPointComponentFactory.CreateDataPointComponent(value, GetDateDataType());
                var newLinePointOption = new ConfigurationOption<DataPointComponent>(new ConfigurationOptionDescriptor(FirstPointId, ToolType, ConfigurationOptionType.DataPointComponent), pointComponent);
                _configurationOptions.AddOrUpdate(newLinePointOption);
            }
        }

        public DateTime UtcLastPointDateTime
        {
            get
            {
                // Same lookup and same 0D fallback as the first point, keyed by LastPointId.
                ConfigurationOption configurationOption = _configurationOptions.GetById(LastPointId);

                if (configurationOption == null)
                {
                    return 0D.UtcFromAlvatecChartJulianDecimal();
                }
                var pointComponent = configurationOption.Value as DataPointComponent<DateTime>;

                if (pointComponent != null)
                {
                    return pointComponent.Value;
                }
                return 0D.UtcFromAlvatecChartJulianDecimal();
            }
            set
            {
                // Mirrors the first-point setter, under LastPointId.
                DataPointComponent pointComponent = DataPointComponentFactory.CreateDataPointComponent(value, GetDateDataType());
                var newLinePointOption = new ConfigurationOption<DataPointComponent>(new ConfigurationOptionDescriptor(LastPointId, ToolType, ConfigurationOptionType.DataPointComponent), pointComponent);
                _configurationOptions.AddOrUpdate(newLinePointOption);
            }
        }
        #endregion

        /// <summary>
        /// This method upgrades the data using old data members in the json object before the new data members were added.
        /// </summary>
        /// <param name="jObject">A reference to the json object containing data about this drawing tool</param>
        public void MovableSeriesUpgradeHelper(Newtonsoft.Json.Linq.JObject jObject, int jsonVersionNum)
        {
            // Only data saved before version 3 is upgraded; newer JSON is left unchanged.
            if(jsonVersionNum < VersionNum)
            {
                bool firstPointDataExists = false, lastPointDataExists = false;
                // Entries are expected in the form "StartDatapoint=41234.5", which splits into two
                // parts and sets FirstPoint to 41234.5. A string with a second '=' splits into
                // three parts and is skipped. A later valid entry overwrites an earlier one.
                foreach (string customAttribute in (Newtonsoft.Json.Linq.JArray)jObject["CUSTOMATTRIBUTES"])
                {
                    if (customAttribute.StartsWith("StartDatapoint"))
                    {
                        var splitAttribute = customAttribute.Split('=');
                        double pointValue;
                        if (splitAttribute != null && splitAttribute.Length == 2 && double.TryParse(splitAttribute[1], out pointValue))
                        {
                            FirstPoint = pointValue;
                            firstPointDataExists = true;
                        }
                    }
                    else if (customAttribute.StartsWith("EndDatapoint"))
                    {
                        var splitAttribute = customAttribute.Split('=');
                        double pointValue;
                        if (splitAttribute != null && splitAttribute.Length == 2 && double.TryParse(splitAttribute[1], out pointValue))
                        {
                            LastPoint = pointValue;
                            lastPointDataExists = true;
                        }
                    }
                }

                // If no entry parsed, the point is set from NA.Val, so a point is always written
                // whenever an upgrade runs.
                if (!firstPointDataExists)
                {
                    FirstPoint = (double)NA.Val;
                }
                if (!lastPointDataExists)
                {
                    LastPoint = (double)NA.Val;
                }
            }
        }

        public DataType GetDateDataType()
        {
            DataType value = _dataType;

            // The contract documents that only Date or DateTime is expected; the field itself
            // holds whatever SetDateDataType stored.
            Contract.Ensures(Contract.Result<DataType>() == DataType.Date || Contract.Result<DataType>() == DataType.DateTime);

            return value;
        }

        /// <summary>
        /// Affects only points written after this call; existing components keep the type they were
        /// built with.
        /// </summary>
        public void SetDateDataType(DataType dataType)
        {
            Contract.Requires(dataType == DataType.Date || dataType == DataType.DateTime);

            _dataType = dataType;
        }

        /// <summary>
        /// The keys match the JSON property names. Each wrapper holds the current DateTime value
        /// plus a setter that writes back through the UTC property, which rebuilds the option with
        /// the current date data type. The result always has exactly two entries.
        /// </summary>
        public Dictionary<string, DrawingToolDateTimeReferenceWrapper> GetDateDataPointMapping()
        {
            Dictionary<string, DrawingToolDateTimeReferenceWrapper> wrapper = new Dictionary<string, DrawingToolDateTimeReferenceWrapper>()
                {
                    {"LASTPOINT", new DrawingToolDateTimeReferenceWrapper(UtcLastPointDateTime, new Action<DateTime>((dateTime) => {UtcLastPointDateTime = dateTime;}))},
                    {"FIRSTPOINT", new DrawingToolDateTimeReferenceWrapper(UtcFirstPointDateTime, new Action<DateTime>((dateTime) => {UtcFirstPointDateTime = dateTime;}))}
                };

            Contract.Ensures(Contract.Result<Dictionary<string, DrawingToolDateTimeReferenceWrapper>>() != null);
            Contract.Ensures(Contract.Result<Dictionary<string, DrawingToolDateTimeReferenceWrapper>>().Any());

            return wrapper;
        }
    }
}
