/*
 * Holds the intraday options tab's editable state for one chart: pre/post trading,
 * alternating-background mode and custom background color. Each value is copied from the chart
 * into a local observable property when the view model is built, and the UI edits only those
 * copies. EndEdit writes the copies back to the chart through async setters, then asks the chart
 * to update. The color list for the picker is built from the chart's series color attributes plus
 * the current custom color.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.Contracts;
using System.Threading.Tasks;
using System.Windows.Media;
using BelreVo.Interop.WelleDorUnicode;
using BelreVo.Platform.Application.ICS.Application.Infrastructure;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions
{
    public class IntradayOptionsTabViewModel : ViewModelBase, ITabViewModel, System.ComponentModel.IEditableObject
    {
        public IntradayOptionsTabViewModel(ChartProxy chartProxy, IServiceProvider serviceProvider)
            : base(serviceProvider)
        {
            Contract.Requires(chartProxy != null);

            _chartProxy = chartProxy;
            // The bound property follows the chart's live value; it is read only here, to seed the
            // editable copy below, so toggling the option does not touch the chart until EndEdit.
            _isPrePostTradingEnabled = BindProperty<bool>(nameof(ChartProxy.IsPrePostTradingEnabled), chartProxy);
            _selectedIsPrePostTrading = CreateProperty(SelectedIsPrePostTradingEnabledPropertyName, _isPrePostTradingEnabled.Value);
            _alternatingBackgroundMode = CreateProperty(nameof(AlternatingBackgroundMode), chartProxy.AlternatingBackground.Mode);
            _customAlternatingBackgroundColor = CreateProperty(nameof(CustomAlternatingBackgroundColor), chartProxy.AlternatingBackground.CustomColor);
        }

        public string Name => ChartOptionsDialogResources.IntradayOptions;

        public static readonly string SelectedIsPrePostTradingEnabledPropertyName = "SelectedIsPrePostTradingEnabled";

        public bool SelectedIsPrePostTradingEnabled
        {
            get => _selectedIsPrePostTrading.Value;
            set => _selectedIsPrePostTrading.Value = value;
        }

        /// <summary>
        /// Lists every value of the enum for the mode picker.
        /// </summary>
        public IEnumerable<AlternatingBackgroundMode> AlternatingBackgroundModes => typeof(AlternatingBackgroundMode).EnumAsEnumerable<AlternatingBackgroundMode>();

        public ObservableCollection<Color> DefaultColorsList
        {
            get
            {
                // The list is built anew on every read, and the read throws if no IChartWrapper
                // service is available.
                IChartWrapper chart = this.Services.GetServiceOrThrow<IChartWrapper>();

                IList<string> colors = new List<string>();
                // Reads the attributes SeriesColor0 through SeriesColor15, in that order.
                for (int index = 0; index < 16; ++index)
                {
                    string colorAttr = chart.GetAttribute<string>("", GetFlags.GET_NO_FLAGS, $"SeriesColor{index}");
                    colors.Add(colorAttr);
                }

                var fdsDefaultColors = new HashSet<Color>();
                foreach (string colorString in colors)
                {
                    int colorAttrValue;
                    // Attribute values that do not parse as an integer are skipped, and duplicate
                    // colors collapse in the HashSet, so the list may hold fewer than sixteen
                    // entries.
                    if (int.TryParse(colorString, out colorAttrValue))
                    {
                        fdsDefaultColors.Add(FdsChartUtilities.FdsChartAttributeValueToColor(colorAttrValue));
                    }
                }

                //To make sure the swatchview for the custom color will display, we add it to the hashset.
                fdsDefaultColors.Add(CustomAlternatingBackgroundColor);

                return new ObservableCollection<Color>(fdsDefaultColors);
            }
        }

        private readonly ChartProxy _chartProxy;
        private readonly BoundProperty<bool> _isPrePostTradingEnabled;
        private readonly ObservableProperty<bool> _selectedIsPrePostTrading;
        private readonly ObservableProperty<AlternatingBackgroundMode> _alternatingBackgroundMode;
        private readonly ObservableProperty<Color> _customAlternatingBackgroundColor;

        public AlternatingBackgroundMode AlternatingBackgroundMode
        {
            get => _alternatingBackgroundMode.Value;
            set => _alternatingBackgroundMode.Value = value;
        }

        public Color CustomAlternatingBackgroundColor
        {
            get => _customAlternatingBackgroundColor.Value;
            set => _customAlternatingBackgroundColor.Value = value;
        }

        public void BeginEdit() { }
        public void CancelEdit() { }

        /// <summary>
        /// Both setters start together, and UpdateAsync runs only after both tasks have ended,
        /// whether or not either one faults. The continuation task is not returned, so callers
        /// cannot wait for the chart update.
        /// </summary>
        public void EndEdit()
        {
            var tasks = new List<Task> {
                _chartProxy.SetIsPrePostTradingEnabledAsync(SelectedIsPrePostTradingEnabled),
                _chartProxy.SetAlternatingBackgroundAsync(new AlternatingBackgroundData(AlternatingBackgroundMode, CustomAlternatingBackgroundColor))
            };
            Task.Factory.ContinueWhenAll(tasks.ToArray(), _ => _chartProxy.UpdateAsync());
        }
    }
}
