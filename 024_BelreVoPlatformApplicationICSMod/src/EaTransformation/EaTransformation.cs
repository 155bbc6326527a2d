using System;
using System.Collections.Generic;
using BelreVo.Platform.Application.ICS.Model.RightClickTransformations;
using BelreVo.Platform.Application.ICS.Service;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Model.EaTransformation
{
    [Serializable]
    [JsonObject(MemberSerialization.OptIn)]
    public class EaTransformationDialogJsonObject
    {
        [JsonProperty("selectedSeriesId")]
        private string _selectedSeriesId;

        [JsonProperty("series")]
        private IEnumerable<EaTransformationSeries> _series;

        //we have to serialise the containing element because the string serialisation of the JSON for the RightClickTransformation
        //doesn't play nicely with the JS widget, which does an eval on it to call setter methods
        [JsonProperty("transformation")]
        private RightClickTransformation _transformation;

        [JsonProperty("startDate")]
        private string _startDate;

        [JsonProperty("endDate")]
        private string _endDate;

        [JsonProperty("ticker")]
        private string _ticker;

        /// <summary>
        ///     The series ID, if any, of the single series on which the transformation dialog was right-clicked.
        ///     Utilised by Beta Regression to auto-select the relevent series.
        /// </summary>
        public string SelectedSeriesId
        {
            get { return _selectedSeriesId; }
        }

        public IEnumerable<EaTransformationSeries> Series
        {
            get { return _series; }
        }

        public RightClickTransformation Transformation
        {
            get { return _transformation; }
        }

        public string StartDate
        {
            get { return _startDate; }
        }

        public string EndDate
        {
            get { return _endDate; }
        }

        public string Ticker
        {
            get { return _ticker; }
        }

        /// <summary>
        /// Values are stored as given; no argument is checked for null.
        /// </summary>
        public EaTransformationDialogJsonObject(string selectedSeriesId, IEnumerable<EaTransformationSeries> series,
            RightClickTransformation transformation, string startDate, string endDate, string ticker)
        {
            _selectedSeriesId = selectedSeriesId;
            _series = series;
            _transformation = transformation;
            _startDate = startDate;
            _endDate = endDate;
            _ticker = ticker;
        }
    }

    /// <summary>
    ///     Represents the response from the estimate associates dialog
    /// </summary>
    public class EaTransformationDialogResponse
    {
        #region Properties

        private IcsServiceStatus _status;
        private IEnumerable<EaTransformationSeries> _series;

        /// <summary>
        ///     Status of the response.  Failed/Cancelled etc.
        /// </summary>
        public IcsServiceStatus Status
        {
            get { return _status; }
            set { _status = value; }
        }

        public IEnumerable<EaTransformationSeries> Series
        {
            get { return _series; }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// A response built this way always starts as Succeeded; the factories below change the
        /// status afterwards.
        /// </summary>
        public EaTransformationDialogResponse(IEnumerable<EaTransformationSeries> series)
        {
            _series = series;
            Status = IcsServiceStatus.Success;
        }

        #endregion

        #region Error Handling

        /// <summary>
        ///     Constructs the error model with the Cancelled Status
        /// </summary>
        /// <returns>Empty estimates association error model</returns>
        public static EaTransformationDialogResponse CancelledTransformationDialogResponse()
        {
            // Even a cancelled reply carries an empty series list, never null.
            return new EaTransformationDialogResponse(new List<EaTransformationSeries>())
            {
                Status = IcsServiceStatus.Cancel
            };
        }

        /// <summary>
        ///     Constructs the error model with the Failed Status
        /// </summary>
        /// <returns>Empty estimates association error model</returns>
        public static EaTransformationDialogResponse FailedTransformationDialogResponse()
        {
            // Like the cancelled reply, this carries an empty list so callers can enumerate Series
            // without a null check.
            return new EaTransformationDialogResponse(new List<EaTransformationSeries>())
            {
                Status = IcsServiceStatus.Failure
            };
        }

        #endregion
    }

    [JsonObject(MemberSerialization.OptIn)]
    public class EaTransformationSeries
    {
        [JsonProperty("seriesId")] private string _seriesId;
        [JsonProperty("fql")] private string _fql;
        [JsonProperty("label")] private string _label;
        [JsonProperty("frequency")] private string _frequency;

        public string SeriesId
        {
            get { return _seriesId; }
        }

        public string Fql
        {
            get { return _fql; }
        }

        public string Label
        {
            get { return _label; }
        }

        public string Frequency
        {
            get { return _frequency; }
        }

        /// <summary>
        /// Note the argument order, fql before seriesId. A null label is stored as an empty string.
        /// </summary>
        public EaTransformationSeries(string fql, string seriesId, string frequency, string label = null)
        {
            _fql = fql;
            _seriesId = seriesId;
            _frequency = frequency;
            _label = label ?? string.Empty;
        }
    }
}
