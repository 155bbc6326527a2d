/*
 * Presents one yield-curve series in the plot options with its curve date, date format and
 * numbered label. The curve date is mirrored between the series' start date and a date widget. A
 * change on the series is copied into the widget, and a date picked in the widget is sent to the
 * series. Writes never set the local value directly; they ask the series to change its start date,
 * and the displayed value is read from the binding to that start date.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Application.Controls.DateControls;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Services;

namespace BelreVo.Platform.Application.ICS.Application.Panes.PlotOptions.YieldCurve
{
    public class CurveSeriesViewModel : SeriesViewModel
    {
        #region Private Types
        #endregion

        #region Private Data Members
        readonly SeriesProxy _series;
        private readonly DateWidgetViewModel _curveDateViewModel;
        private readonly BoundProperty<ContextRelativeDate> _yieldDate;
        private readonly TransformedProperty<int, string> _IdLabel;
        private readonly ObservableProperty<string> _dateFormat;
        #endregion

        #region Public Members
        public static readonly string YieldDatePropertyName = "YieldDate";
        #endregion

        #region Public Interface

        public DateWidgetViewModel CurveDateViewModel => _curveDateViewModel;

        public string DateFormat
        {
            get => _dateFormat.Value;
            set => _dateFormat.Value = value;
        }

        public ContextRelativeDate YieldDate
        {
            get => _yieldDate.Value;
            // Assigning does not change what the getter returns at once; it only starts the
            // series' asynchronous start-date update.
            set => _series.SetStartDateAsync(value);
        }

        public override string IdLabel => _IdLabel.Value;

        #endregion

        #region Constructor
        public CurveSeriesViewModel(ChartProxy chart, PlotViewModel plot, SeriesProxy series, IServiceProvider services) : base(services, chart, plot, series)
        {
            System.Diagnostics.Contracts.Contract.Requires(series != null, "null != series");
            _series = series;
            // The format is read from the host settings service once, at construction; after that
            // it changes only through the DateFormat setter.
            _dateFormat = CreateProperty<string>(nameof(DateFormat), services.GetServiceOrThrow<IHostSettingsService>().DateFormat.DotNetFormatString);
            _yieldDate = BindProperty<ContextRelativeDate>(YieldDatePropertyName, _series, nameof(_series.StartDate));
            _IdLabel =
                TransformProperty<int, string>(IdLabelPropertyName, _Series, SeriesNumberToLabel,
                    nameof(SeriesProxy.SeriesNumber));

            // The widget is seeded with the series' current start date.
            _curveDateViewModel = new DateWidgetViewModel(YieldCurveUtils.ValidCurveDateTypes, YieldDate, services);

            _yieldDate.ValueChanged += (e, a) =>
            {
                CurveDateViewModel.SetUserSelectedDateTime(YieldDate);
            };

            _curveDateViewModel.PropertyChanged += (_, args) =>
            {
                if (args.PropertyName == DateWidgetViewModel.SelectedDatePropertyName)
                {
                    OnDateWidgetDateChanged();
                }
            };
        }

        #endregion

        #region Private Data Members
        #endregion
        #region Private Methods

        private void OnDateWidgetDateChanged()
        {
            // Skipping an unchanged date stops a loop: copying YieldDate into the widget would
            // otherwise send the same date straight back to the series.
            if (!YieldDate.Equals(CurveDateViewModel.GetUserSelectedDateTime()))
            {
                _series.SetStartDateAsync(CurveDateViewModel.GetUserSelectedDateTime());
            }
        }

        /// <summary>
        /// Builds the label from the resource format, with the series number as its only argument.
        /// </summary>
        protected override string SeriesNumberToLabel(int seriesNumber)
        {
            return string.Format(PlotOptionsResources.CurveSeriesIdLabelFormat, seriesNumber);
        }
        #endregion
    }
}
