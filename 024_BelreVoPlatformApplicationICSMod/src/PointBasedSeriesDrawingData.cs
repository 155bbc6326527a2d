/*
 * Drawing data for a series tool anchored at one moment. Point is a plain double serialized as
 * POINT. UtcPointDateTime converts it to and from a UTC DateTime on every access rather than
 * storing a DateTime. The date data type is held for the IDateTimeAwareTool interface and is not
 * used by this class's own properties. GetDateDataPointMapping exposes the single point with a
 * write-back callback.
 */
using BelreVo.Platform.Application.ICS.Extensions;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using BelreVo.Platform.Application.ICS.Model.Drawings;
using BelreVo.Platform.Application.ICS.Utilities;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Drawings;

namespace BelreVo.Platform.Application.ICS.Model
{
    public class PointBasedSeriesDrawingData : SeriesDrawingData, IDateTimeAwareTool
    {
        /// <summary>
        /// Only read by GetDateDataType in this class; setting it does not change how Point is
        /// stored.
        /// </summary>
        private DataType _dateDataType = DataType.Date;

        public PointBasedSeriesDrawingData()
        {
            _versionNumbers.Add(VersionKey, VersionNum);
        }

        #region Overrides

        public override bool IsEqualTo(BaseDrawingData bdd)
        {
            var point = bdd as PointBasedSeriesDrawingData;
            if (point == null)
            {
                return false;
            }

            // Point is compared with exact ==, unlike the tolerance-based comparison in
            // MovableSeriesDrawingData.
            return base.IsEqualTo(point)
                   && Point == point.Point;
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
                // For example, base 1 and a Point hash of 0 give 397. The unchecked block lets
                // larger products wrap around.
                return base.GetDataId() * 397 ^ Point.GetHashCode();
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
            get { return "POINTSERIESBASE"; }
        }

        public static int VersionNum
        {
            get { return 2; }
        }

        [JsonProperty("POINT")]
        public double Point { get; set; }

        public DateTime UtcPointDateTime
        {
            get
            {
                return Point.UtcFromAlvatecChartJulianDecimal();
            }
            set
            {
                // Writing a DateTime replaces Point with its converted decimal value, so the two
                // properties never drift apart.
                Point = NaConvert.Convert<double>(value.ToAlvatecChartJulianDecimal());
            }
        }

        #endregion

        public DataType GetDateDataType()
        {
            DataType value = _dateDataType;

            Contract.Ensures(Contract.Result<DataType>() == DataType.Date || Contract.Result<DataType>() == DataType.DateTime);

            return value;
        }

        public void SetDateDataType(DataType dataType)
        {
            Contract.Requires(dataType == DataType.Date || dataType == DataType.DateTime);

            _dateDataType = dataType;
        }

        /// <summary>
        /// Returns one entry keyed "POINT". Its callback writes through UtcPointDateTime, and so
        /// ends up in Point.
        /// </summary>
        public Dictionary<string, DrawingToolDateTimeReferenceWrapper> GetDateDataPointMapping()
        {
            Dictionary<string, DrawingToolDateTimeReferenceWrapper> wrapper = new Dictionary<string, DrawingToolDateTimeReferenceWrapper>()
                {
                    {"POINT", new DrawingToolDateTimeReferenceWrapper(UtcPointDateTime, new Action<DateTime>((dateTime) => {UtcPointDateTime = dateTime;}))}
                };

            Contract.Ensures(Contract.Result<Dictionary<string, DrawingToolDateTimeReferenceWrapper>>() != null);
            Contract.Ensures(Contract.Result<Dictionary<string, DrawingToolDateTimeReferenceWrapper>>().Any());

            return wrapper;
        }
    }
}
