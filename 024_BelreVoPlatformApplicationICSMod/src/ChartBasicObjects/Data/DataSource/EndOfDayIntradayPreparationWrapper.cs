using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.Transformation;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using System;
using System.Linq;
using BelreVo.Platform.Application.ICS.Extensions.DoubleExtensions;
using BelreVo.Platform.Application.ICS.Extensions.DateTimeExtensions;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource
{
    // EndOfDayIntradayPreparationWrapper represents the portion of EndOfDayIntradayDataSource
    // for handling the end-of-day day and the intraday appendix.
    public class EndOfDayIntradayPreparationWrapper : IntradayPreparationWrapper
    {
        // _specialFieldPrepWrapper will randle fields like high, low and volume where the intraday
        // value isn't just appended.
        private readonly IFieldPreparationWrapper _specialFieldPrepWrapper;
        private readonly IDataModePreparationWrapper _dataModePrepWrapper;
        private readonly int _dataModeTransIndex;

        // _originalLatestDateFormula is the result of parsing the old date formula when it was most recently requested.
        private string _originalLatestDateFormula;

        // _parsedLatestDateFormula is the result of parsing the availability-time date formula when it was most recently requested.
        private string _parsedLatestDateFormula;

        /// <param name="dataItem">The FQL definition for the underlying data item</param>
        /// <param name="ticker">The ticker of the security this data belongs to</param>
        /// <param name="trans">The defined transformations for processing this data</param>
        public EndOfDayIntradayPreparationWrapper(DataItemDefinition dataItem, string ticker, IEnumerable<IIntradayTransformation> trans)
            : base(dataItem, ticker, trans)
        {
            Contract.Requires(dataItem != null);
            Contract.Requires(ticker != null);
            Contract.Requires(trans != null);

            // "High" and "Volume" must match exactly, while "High Price" and "Low Price" match in
            // any case.
            if (dataItem.DataItemId == "High" || string.Equals(dataItem.DataItemId, "High Price", StringComparison.OrdinalIgnoreCase))
            {
                _specialFieldPrepWrapper = new HighPricePreparationWrapper();
            }
            else if (dataItem.DataItemId == "Low" || string.Equals(dataItem.DataItemId, "Low Price", StringComparison.OrdinalIgnoreCase))
            {
                _specialFieldPrepWrapper = new LowPricePreparationWrapper();
            }
            else if (dataItem.DataItemId == "Volume")
            {
                _specialFieldPrepWrapper = new VolumePreparationWrapper(dataItem, ticker);
            }
            else
            {
                _specialFieldPrepWrapper = new NoOpPreparationWrapper();
            }

            var fqlCode = _dataItem.FqlDataItem.Y.FqlCode;

            _dataModeTransIndex = -1;
            // Only the first index or relative transformation in the list is replaced; its
            // position is kept so ProcessUpdate can put the prepared copy back in the same place.
            for (var i = 0; i < trans.Count(); ++i)
            {
                var t = trans.ElementAt(i);
                if (t is IndexTransformation)
                {
                    _dataModePrepWrapper = new IndexPreparationWrapper(fqlCode, t as IndexTransformation, _ticker);
                    _dataModeTransIndex = i;
                    break;
                }
                if (t is RelativeTransformation)
                {
                    _dataModePrepWrapper = new RelativePreparationWrapper(_dataItem.FqlDataItem, t as RelativeTransformation, _ticker);
                    _dataModeTransIndex = i;
                    break;
                }
            }

            // With no index or relative transformation, absolute mode is used; it adds no requests
            // and yields no replacement, so the transformations pass through unchanged.
            if (_dataModePrepWrapper == null)
            {
                _dataModePrepWrapper = new AbsolutePreparationWrapper();
            }
        }

        /// <summary>
        /// Queues parsed FQL from the DataItem with the ICS_Data_Fetcher. Partly a complicated fallback to support availability-time FQL.
        /// </summary>
        /// <param name="fqlRequests">The associated DataSource's DataRequestGroup</param>
        /// <param name="dsp">The DataSourceParameter to parse based off of</param>
        /// <param name="oldDateFormula">The old date FQL Formula to queue up to see if there are new availability-time results</param>
        /// <param name="parsedDateFormula">The new availability-time result to queue up to see if there are new availability-time results</param>
        public override void RequestUpdate(DataRequestGroup fqlRequests, DataSourceParameter dsp, string oldDateFormula, string parsedDateFormula)
        {
            Contract.Requires(fqlRequests != null);
            Contract.Requires(dsp != null);

            // The date formulas are parsed with a NOW to NOW daily range so they resolve to the
            // single latest date, whatever the chart's own range and frequency are.
            var dspNoAvailability =
                    dsp.With(new ContextRelativeDate("NOW"), new ContextRelativeDate("NOW"),
                             FrequencySetting.Daily);

            // Without a valid real-time item, nothing is requested and ProcessUpdate also returns
            // false, so no intraday transformations are produced.
            if (!_dataItem.RealTimeDataItem.IsValid)
            {
                return;
            }

            // Note: The following FQL results are written twice because the transformation data points might
            // come from that output.
            // The parsed formulas are cached so that ProcessUpdate can look up their results.
            _originalLatestDateFormula = Utilities.ParseFqlParameters(oldDateFormula, dspNoAvailability,false);
            // Both parsed formulas are kept in fields because ProcessUpdate has to build identical
            // FqlRequest keys to look up their results.
            _parsedLatestDateFormula = Utilities.ParseFqlParameters(parsedDateFormula, dspNoAvailability,false);
            fqlRequests.AddRequest(new FqlRequest(_ticker, _originalLatestDateFormula));
            fqlRequests.AddRequest(new FqlRequest(_ticker, _parsedLatestDateFormula));
            _specialFieldPrepWrapper.RequestUpdate(fqlRequests, dsp);
            _dataModePrepWrapper.RequestUpdate(fqlRequests, dsp);
        }

        /// <summary>
        /// Handles the result of the ICS_Data_Fetcher request and safely caches the results and makes available
        /// a new TransformationPipeline.
        /// </summary>
        /// <param name="fqlRequests">The queue of results for the ICS_Data_Fetcher (It is already updated).</param>
        /// <param name="last">The last data point of the end-of-day data.</param>
        /// <param name="trans">The new PipelineTransformation object.</param>
        /// <returns>Whether or not new results have become available through the ICS_Data_Fetcher</returns>
        public override bool ProcessUpdate(DataRequestGroup fqlRequests, DataPoint last, out List<IIntradayTransformation> trans)
        {
            Contract.Requires(fqlRequests != null);
            Contract.Requires(last != null);

            trans = new List<IIntradayTransformation>();
            if (!_dataItem.RealTimeDataItem.IsValid)
            {
                return false;
            }

            // We have to parse at two different dates here:  Currently-available date and date that we assume the FQL
            // will make available.  Parsing at the currently-available date is an optimization to avoid data pops.
            var originalLatestDate = fqlRequests.GetResult(new FqlRequest(_ticker, _parsedLatestDateFormula)).LastOrDefault();
            if (originalLatestDate == null || originalLatestDate == NA.Val)
            {
                originalLatestDate = fqlRequests.GetResult(new FqlRequest(_ticker, _originalLatestDateFormula)).LastOrDefault();
            }
            if (originalLatestDate == null || originalLatestDate == NA.Val)
            {
                return false;
            }

            var lastDatapointDate = last.X.ValueAs<DateTime>();
            var latestDate = NaConvert.Convert<string>(originalLatestDate).FromyyyyMMddToDateTime();

            // The live value may only extend the history when the latest available date is the
            // same as the date of the last end-of-day point.
            if (!latestDate.Equals(lastDatapointDate))
            {
                //Return false because there was an intraday update and we need to get the new date before we re-calculate
                return false;
            }

            List<IIntradayTransformation> fieldPrepTrans;
            // Any preparer returning false stops the whole update, and trans stays an empty list.
            if (!_specialFieldPrepWrapper.ProcessUpdate(fqlRequests, last.X, last.Y, out fieldPrepTrans))
            {
                return false;
            }

            IIntradayTransformation relativePrepTrans;
            if (!_dataModePrepWrapper.ProcessUpdate(fqlRequests, out relativePrepTrans))
            {
                return false;
            }

            // The prepared mode transformation is put in place of the configured one at
            // _dataModeTransIndex, and the others keep their order before and after it.
            if (relativePrepTrans != null)
            {
                for (var i = 0; i < _dataModeTransIndex; ++i)
                {
                    trans.Add(_transformations.ElementAt(i));
                }
                trans.Add(relativePrepTrans);
                for (var i = _dataModeTransIndex + 1; i < _transformations.Count(); ++i)
                {
                    trans.Add(_transformations.ElementAt(i));
                }
            }
            else
            {
                trans.AddRange(_transformations);
            }
            // Field transformations (max, min, volume scaling) always run after all mode
            // transformations.
            if (fieldPrepTrans != null)
            {
                trans.AddRange(fieldPrepTrans);
            }

            return true;
        }

        /// <summary>
        /// This IDataModePreparationWrapper does not do any extra transformation or processing. It is used for absolute
        /// data mode.
        /// </summary>
        private class AbsolutePreparationWrapper : IDataModePreparationWrapper
        {
            public void RequestUpdate(DataRequestGroup fqlRequests, DataSourceParameter dsp)
            {
            }

            public bool ProcessUpdate(DataRequestGroup fqlRequests, out IIntradayTransformation trans)
            {
                trans = null;
                return true;
            }
        }

        /// <summary>
        /// This IDataModePreparationWrapper handles additional processing needed for calculating a chart in index data mode.
        /// </summary>
        private class IndexPreparationWrapper : IDataModePreparationWrapper
        {
            private readonly IndexTransformation _indexTransformation;
            private readonly string _fqlCode;
            private readonly string _ticker;
            private string _indexedDateValueRequest;

            public IndexPreparationWrapper(string fqlCode, IndexTransformation dataModeTrans, string ticker)
            {
                _indexTransformation = dataModeTrans;
                _fqlCode = fqlCode;
                _ticker = ticker;
            }

            public void RequestUpdate(DataRequestGroup fqlRequests, DataSourceParameter dsp)
            {
                // Asks for the value from the index start date forward; the first non-NA value is
                // the base being indexed.
                var indexedDSP = dsp.With(_indexTransformation.IndexStartDate, new ContextRelativeDate(ContextRelativeDateEnum.Latest));
                _indexedDateValueRequest = Utilities.ParseFqlParameters(_fqlCode, indexedDSP);
                fqlRequests.AddRequest(new FqlRequest(_ticker, _indexedDateValueRequest));
            }

            public bool ProcessUpdate(DataRequestGroup fqlRequests, out IIntradayTransformation trans)
            {
                trans = null;
                var indexValueLegacy = DataVectorHelper.GetFirstNonNAValue(fqlRequests.GetResult(new FqlRequest(_ticker, _indexedDateValueRequest)));
                if (indexValueLegacy == NA.Val)
                {
                    return false;
                }

                var indexValue = _indexTransformation.IndexValue;
                // A zero index value falls back to 100, so a zero base becomes 100, not a factor
                // of zero.
                if (indexValue.AlmostEqual(0))
                {
                    indexValue = 100;
                }
                // For example, index value 100 and base price 50 give a factor of 2, so a live
                // price of 55 is shown as 110.
                var indexedFactor = indexValue / indexValueLegacy;
                // The original IndexValue is passed, not the fallback of 100; the fallback only
                // feeds the factor.
                trans = new IndexTransformation(_indexTransformation.IndexValue, _indexTransformation.IndexStartDate, _indexTransformation.ParentObjectType, indexedFactor);

                return true;
            }
        }

        /// <summary>
        /// This IDataModePreparationWrapper handles additional processing needed for calculating a chart in relative data mode.
        /// </summary>
        private class RelativePreparationWrapper : IDataModePreparationWrapper
        {
            private readonly RelativeTransformation _relativeTransformation;
            private readonly FqlDataItemDefinitions _fqlDataItemDefinition;
            private readonly string _ticker;

            private FqlRequest _primaryDateRequest, _primaryValueRequest, _relativeDateRequest, _relativeValueRequest;

            public RelativePreparationWrapper(FqlDataItemDefinitions fqlDataItemDefinition, RelativeTransformation dataModeTrans, string ticker)
            {
                _fqlDataItemDefinition = fqlDataItemDefinition;
                _relativeTransformation = dataModeTrans;
                _ticker = ticker;
            }

            public void RequestUpdate(DataRequestGroup fqlRequests, DataSourceParameter dsp)
            {
                // Only the IndexValue method needs history; other methods request nothing and get
                // a factor of 0.0.
                if (!Equals(_relativeTransformation.CalculationMethod, RelativeCalculationMethod.IndexValue))
                {
                    return;
                }

                var vars = new Dictionary<string, string>(dsp.Variables);
                // The values are asked for in absolute mode so the factor comes from raw prices,
                // not from values already made relative.
                vars["varDATAMODE"] = DataMode.ABS_MODE.GetNameForFqlVariable();

                var dspRelativeAndIndexed = dsp.With(_relativeTransformation.IndexedStartDate,
                        new ContextRelativeDate(ContextRelativeDateEnum.Latest), variables: vars);
                var parsedPrimaryValueFqlFormula = Utilities.ParseFqlParameters(_fqlDataItemDefinition.Y.FqlCode, dspRelativeAndIndexed);

                var parsedRelativeValueFqlFormula = parsedPrimaryValueFqlFormula;

                // If the FQL uses "This Company" as the ticker, replace it with the relative ticker so that results will be coherent.
                var getFqlArrayStart = "GET_FQL_ARRAY_UQ('{0}'";
                // The primary ticker is swapped for the relative ticker only when the formula
                // starts with the primary ticker; otherwise both requests use the same formula.
                if (parsedPrimaryValueFqlFormula.StartsWith(string.Format(getFqlArrayStart, _ticker)))
                {
                    parsedRelativeValueFqlFormula = string.Format(getFqlArrayStart, _relativeTransformation.RelativeTicker)
                        + parsedPrimaryValueFqlFormula.Substring(string.Format(getFqlArrayStart, _ticker).Length);
                }

                _primaryValueRequest = new FqlRequest(_ticker, parsedPrimaryValueFqlFormula);

                // XFieldString is used for time
                _primaryDateRequest = new FqlRequest(_ticker, Utilities.ParseFqlParameters(_fqlDataItemDefinition.X.FqlCode, dspRelativeAndIndexed));
                _relativeDateRequest = new FqlRequest(_relativeTransformation.RelativeTicker, Utilities.ParseFqlParameters(_fqlDataItemDefinition.X.FqlCode, dspRelativeAndIndexed));

                _relativeValueRequest = new FqlRequest(_relativeTransformation.RelativeTicker, parsedRelativeValueFqlFormula);

                fqlRequests.AddRequest(_primaryValueRequest);
                fqlRequests.AddRequest(_primaryDateRequest);
                fqlRequests.AddRequest(_relativeValueRequest);
                fqlRequests.AddRequest(_relativeDateRequest);
            }

            public bool ProcessUpdate(DataRequestGroup fqlRequests, out IIntradayTransformation trans)
            {
                trans = null;
                double relativeFactor;

                switch (_relativeTransformation.CalculationMethod)
                {
                    // A method other than IndexValue gets a factor of 0.0 and still returns true.
                    default:
                        relativeFactor = 0.0;
                        break;
                    case RelativeCalculationMethod.IndexValue:
                        var primaryDate = fqlRequests.GetResult(_primaryDateRequest);
                        // Date vectors are normalized before being paired with values, so primary
                        // and relative points line up by date.
                        FqlDataSource.NormalizeDateResultVector(primaryDate, DataType.DateTime);
                        var relativeValueDate = fqlRequests.GetResult(_relativeDateRequest);
                        FqlDataSource.NormalizeDateResultVector(relativeValueDate, DataType.DateTime);
                        var primaryDataPoints = DataVectorHelper.GetDataPointList(primaryDate, fqlRequests.GetResult(_primaryValueRequest), true);
                        var relativeDataPoints = DataVectorHelper.GetDataPointList(relativeValueDate, fqlRequests.GetResult(_relativeValueRequest), true);

                        relativeFactor = RelativeTransformation.CalculateRelativeFactor(primaryDataPoints, relativeDataPoints,
                                                                                _relativeTransformation.IndexedValue);
                        break;
                }

                trans = new RelativeTransformation(_relativeTransformation.IndexedStartDate,
                                                 _relativeTransformation.IndexedValue,
                                                 _relativeTransformation.RelativeTicker,
                                                 _relativeTransformation.CalculationMethod,
                                                 _relativeTransformation.ParentObjType,
                                                 relativeFactor,
                                                 _relativeTransformation.TransFormationBase);
                return true;
            }
        }

        /// <summary>
        /// This IFieldPreparationWrapper does no data field specific processing. Can be easily extended to work with
        /// other such fixed fields.
        /// </summary>
        private class NoOpPreparationWrapper : IFieldPreparationWrapper
        {
            public void RequestUpdate(DataRequestGroup fqlRequests, DataSourceParameter dsp)
            {
            }

            public bool ProcessUpdate(DataRequestGroup fqlRequests, ResultData latestDate, ResultData latestValue, out List<IIntradayTransformation> trans)
            {
                trans = new List<IIntradayTransformation>();
                return true;
            }
        }

        /// <summary>
        /// This IFieldPreparationWrapper handles the processing used for evaluating the field "High".
        /// </summary>
        private class HighPricePreparationWrapper : IFieldPreparationWrapper
        {
            public void RequestUpdate(DataRequestGroup fqlRequests, DataSourceParameter dsp)
            {
            }

            public bool ProcessUpdate(DataRequestGroup fqlRequests, ResultData latestDate, ResultData latestValue, out List<IIntradayTransformation> trans)
            {
                var value = latestValue.ValueAs<double>();
                // Caps the day's high at the live value from the last point, so the high never
                // drops below the current price.
                trans = new List<IIntradayTransformation> { new MaxTransformation<double>(value) };
                return true;
            }
        }

        /// <summary>
        /// This IFieldPreparationWrapper handles the processing used for evaluating the field "Low".
        /// </summary>
        private class LowPricePreparationWrapper : IFieldPreparationWrapper
        {
            public void RequestUpdate(DataRequestGroup fqlRequests, DataSourceParameter dsp)
            {
            }

            public bool ProcessUpdate(DataRequestGroup fqlRequests, ResultData latestDate, ResultData latestValue, out List<IIntradayTransformation> trans)
            {
                var value = latestValue.ValueAs<double>();
                // Floors the day's low at the live value, so the low never rises above the current
                // price.
                trans = new List<IIntradayTransformation> { new MinTransformation<double>(value) };
                return true;
            }
        }

        /// <summary>
        /// This IFieldPreparationWrapper handles the processing used for evaluating the field "Volume", which is a special
        /// case because intraday volume isn't right-appended to a chart because volume should be scaled.
        /// </summary>
        private class VolumePreparationWrapper : IFieldPreparationWrapper
        {
            private readonly DataItemDefinition _dataItem;
            private readonly string _ticker;

            private string _toDateLastVolumeRequest;

            public VolumePreparationWrapper(DataItemDefinition dataItem, string ticker)
            {
                _dataItem = dataItem;
                _ticker = ticker;
            }

            public void RequestUpdate(DataRequestGroup fqlRequests, DataSourceParameter dsp)
            {
                // Requests nothing for daily charts, or while an earlier request has not yet been
                // used by ProcessUpdate.
                if (_toDateLastVolumeRequest != null || dsp.Frequency == FrequencySetting.Daily)
                {
                    return;
                }

                var toDateDSP =
                    dsp.With(new ContextRelativeDate("0"), new ContextRelativeDate("0"));
                _toDateLastVolumeRequest = Utilities.ParseFqlParameters(_dataItem.FqlDataItem.Y.FqlCode, toDateDSP);

                fqlRequests.AddRequest(new FqlRequest(_ticker, _toDateLastVolumeRequest));
            }

            public bool ProcessUpdate(DataRequestGroup fqlRequests, ResultData latestDate, ResultData latestValue, out List<IIntradayTransformation> trans)
            {
                trans = new List<IIntradayTransformation>();
                //divide by 1,000,000
                trans.Add(new DivideTransformation<double>(1000000.0));

                // A null request means a daily chart, or no request was made since the last
                // ProcessUpdate; then only scaling is applied.
                if (_toDateLastVolumeRequest == null)
                {
                    //daily chart - nothing more to do
                    return true;
                }

                // On Monday, the last volume value is from the previous trading day (Friday),
                // so cancel any existing request.
                var latestDateValue = latestDate.ValueAs<DateTime>();
                // Clearing the request on every exit lets the next RequestUpdate issue a fresh
                // one.
                if (latestDateValue == NA.Val)
                {
                    _toDateLastVolumeRequest = null;
                    return false;
                }
                // On Monday the latest period is the previous trading day, so its volume is not
                // added.
                if (latestDateValue.DayOfWeek == DayOfWeek.Monday)
                {
                    _toDateLastVolumeRequest = null;
                    return true;
                }

                //get the last value
                var toDateLastVolRes = fqlRequests.GetResult(new FqlRequest(_ticker, _toDateLastVolumeRequest));
                _toDateLastVolumeRequest = null;

                // The AddTransformation is added after the divide, so the live volume is scaled
                // first and then the last volume value is added to it.
                var toDateLastVolume = toDateLastVolRes.LastOrDefault();
                if (toDateLastVolume == null)
                {
                    return false;
                }

                var lastVolume = NaConvert.Convert<double>(toDateLastVolume);
                trans.Add(new AddTransformation<double>(lastVolume));

                return true;
            }
        }

        private interface IDataModePreparationWrapper
        {
            void RequestUpdate(DataRequestGroup fqlRequests, DataSourceParameter dsp);
            bool ProcessUpdate(DataRequestGroup fqlRequests, out IIntradayTransformation trans);
        }

        private interface IFieldPreparationWrapper
        {
            void RequestUpdate(DataRequestGroup fqlRequests, DataSourceParameter dsp);
            bool ProcessUpdate(DataRequestGroup fqlRequests, ResultData latestDate, ResultData latestValue, out List<IIntradayTransformation> trans);
        }
    }
}
