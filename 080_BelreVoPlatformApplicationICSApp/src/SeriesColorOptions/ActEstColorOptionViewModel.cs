/*
 * Edits a series color setting with one color for actuals and another for estimates, holding both
 * as observable properties seeded from the model setting. DefaultColors offers the chart palette
 * with any custom choices added. Apply writes a new ActualEstimatesColorSetting built from the
 * current two colors to the series proxy.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Media;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.SeriesColorSettings;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Application.SeriesColorOptions
{
    public class ActEstColorOptionViewModel : SeriesColorOptionViewModel
    {
        private readonly ObservableProperty<Color> _actColor;
        private readonly ObservableProperty<Color> _estColor;

        public Color EstColor
        {
            get { return _estColor.Value; }
            set { _estColor.Value = value; }
        }

        public Color ActColor
        {
            get { return _actColor.Value; }
            set { _actColor.Value = value; }
        }

        public ObservableCollection<Color> DefaultColors
        {
            get
            {
                // Rebuilt on every read from the series colors of the chart wrapper service.
                IList<Color> colors =
                    new ObservableCollection<Color>(FdsChartUtilities.GetSeriesColors(Services.GetServiceOrThrow<General.IChartWrapper>()));
                // Colors missing from the palette are appended and the list is then reversed, so
                // they come first: palette [A,B,C] with ActColor X and EstColor B gives [A,B,C,X],
                // returned as [X,C,B,A].
                if (!colors.Contains(ActColor))
                {
                    colors.Add(ActColor);
                }
                if (!colors.Contains(EstColor))
                {
                    colors.Add(EstColor);
                }
                return new ObservableCollection<Color>(colors.Reverse());
            }
        }
        public ActEstColorOptionViewModel(ActualEstimatesColorSetting modelSetting, Model.Proxies.SeriesProxy series,
            IServiceProvider services) : base(series, services)
        {
            System.Diagnostics.Contracts.Contract.Requires(null != modelSetting);
            _actColor = CreateProperty<Color>(nameof(ActColor), modelSetting.ActualsColor);
            _estColor = CreateProperty<Color>(nameof(EstColor), modelSetting.EstimatesColor);
        }

        public override ColorSettingType ColorSettingType => ColorSettingType.ActualEstimates;

        /// <summary>
        /// The chosen colors are sent to the series only through this call, which returns the
        /// proxy's task for the caller to await.
        /// </summary>
        public override Task Apply()
        {
            var setting = new ActualEstimatesColorSetting(ActColor, EstColor);
            return _series.SetColorAsync(setting);
        }
    }
}
