/*
 * Backs the end-of-line labels tab of the chart options dialog, with one chart-wide mode and one
 * mode per series, each held as a description string. The chart-wide choice starts from the
 * chart's bound EndOfLineLabelsMode and follows later changes to it. The per-series rows come from
 * a SeriesListViewModel. Nothing is written while editing; EndEdit maps each chosen description
 * back to EndOfLineLabelsType and sends the per-series values first, then the chart-wide one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions
{
    internal class LineLabelsViewModel : ViewModelBase, ITabViewModel
    {
        readonly BoundProperty<EndOfLineLabelsType> _baseEndOfLineLabelsMode;

        public string Name => ChartOptionsDialogResources.EndOfLineLabels;

        readonly ObservableProperty<string> _endOfLineLabelsMode;

        /// <summary>
        /// The chart-wide choices leave out LatestValue and None. LatestValue can still result, as
        /// the fallback of GetEndOfLineLabelFromDescription.
        /// </summary>
        public IEnumerable<string> EndOfLineLabelOptions => _chartProxy.ChartTypeBehavior.SupportedEndOfLineLabelsTypes
                .Where(type => type != EndOfLineLabelsType.LatestValue && type != EndOfLineLabelsType.None)
                .Select(type => type.GetDescription());

        public string EndOfLineLabelsMode
        {
            get { return _endOfLineLabelsMode.Value; }
            set
            {
                // Null or empty input is dropped, so the last valid choice stays.
                if (!string.IsNullOrEmpty(value))
                {
                    _endOfLineLabelsMode.Value = value;
                }
            }
        }

        void OnBaseLineLabelsModeChangedEvent(object sender, ValueChangedEventArgs<EndOfLineLabelsType> arg)
        {
            // Keeps the shown string in step when the chart's mode changes elsewhere. It goes
            // through the setter, so an empty description is ignored.
            EndOfLineLabelsMode = arg.NewValue.GetDescription();
        }

        readonly ChartProxy _chartProxy;
        readonly SeriesListViewModel<SeriesEndOfLineLabelsMode> _seriesListViewModel;
        public SeriesListViewModel<SeriesEndOfLineLabelsMode> SeriesListViewModel =>_seriesListViewModel ;

        internal LineLabelsViewModel(ChartProxy chartProxy, IServiceProvider provider)
            : base(provider)
        {
            _chartProxy = chartProxy;

            _baseEndOfLineLabelsMode = BindProperty<EndOfLineLabelsType>("BaseEndOfLineLabels", chartProxy, ICS_Chart.EndOfLineLabelsModePropertyName);
            // Seeds the editable string from the chart's current mode, so the tab opens showing
            // it.
            _endOfLineLabelsMode = CreateProperty<string>(ICS_Chart.EndOfLineLabelsModePropertyName, _baseEndOfLineLabelsMode.Value.GetDescription());

            _baseEndOfLineLabelsMode.ValueChanged += OnBaseLineLabelsModeChangedEvent;

            var allEndOfLineLabels = EndOfLineLabelOptions.ToList();
            // Series may pick None, so it goes first in their list. For example, options A, B
            // become None, A, B.
            allEndOfLineLabels.Insert(0, EndOfLineLabelsType.None.GetDescription());

            // Lists only series whose behaviour allows changing the label, taken from
            // user-modifiable plots and editable series. Each row shows its DisplayedMode's
            // description.
            _seriesListViewModel = new SeriesListViewModel<SeriesEndOfLineLabelsMode>(
                chartProxy,
                ser => ser.ChartTypeBehavior.CanChangeEndOfLineLabel,
                allEndOfLineLabels, 
                ICS_Series.EndOfLineLabelsModePropertyName,
                IcsApplicationStrings.Label,
                t => t.DisplayedMode.GetDescription(),
                provider);
        }

        public void BeginEdit()
        {
        }

        public void EndEdit()
        {
            var actions = new List<Action>();

            var lineLabelsPerSeries = SeriesListViewModel.ProxyToListEntry
                .Select(t => new Action(() =>
                {
                    t.Key.SetEndOfLineLabelsAsync(GetEndOfLineLabelFromDescription(t.Value.SelectedOption));
                }));

            // The chart-wide action is added last, so it runs after every per-series call.
            Action baseLineLabels = () => _chartProxy.SetEndOfLineLabelsModeAysnc(GetEndOfLineLabelFromDescription(_endOfLineLabelsMode.Value));

            actions.AddRange(lineLabelsPerSeries);
            actions.Add(baseLineLabels);

            foreach (var action in actions)
            {
                action.Invoke();
            }
        }

        /// <summary>
        /// Scans all enum values and compares their descriptions; a string that no value describes
        /// yields LatestValue.
        /// </summary>
        static EndOfLineLabelsType GetEndOfLineLabelFromDescription(string description)
        {
            foreach (var enumDefaultValue in Enum.GetValues(typeof(EndOfLineLabelsType)).Cast<EndOfLineLabelsType>())
            {
                if (enumDefaultValue.GetDescription() == description)
                {
                    return enumDefaultValue;
                }
            }
            return EndOfLineLabelsType.LatestValue;
        }

        public void CancelEdit()
        {
        }
    }
}
