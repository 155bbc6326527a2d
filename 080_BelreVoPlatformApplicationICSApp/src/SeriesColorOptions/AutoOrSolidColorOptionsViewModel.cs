/*
 * Edits a series' single-color setting, where the series either uses its automatic color or a
 * chosen solid color. The automatic color is looked up once, from the series' auto color index. No
 * flag is stored: IsAutomatic is true exactly when SolidColor equals that color. Apply sends the
 * derived flag and the solid color back to the series proxy.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Threading.Tasks;
using System.Windows.Media;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.SeriesColorSettings;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Application.SeriesColorOptions
{
    public class AutoOrSolidColorOptionsViewModel : SeriesColorOptionViewModel
    {
        private readonly Color _autoColor;
        private readonly ObservableProperty<Color> _solidColor;

        public Color SolidColor
        {
            get { return _solidColor.Value; }
            set { _solidColor.Value = value; }
        }

        public Color AutoColor => _autoColor;

        public bool IsAutomatic
        {
            // Picking a swatch equal to the auto color therefore makes the setting automatic.
            get { return AutoColor == SolidColor; }
        }

        public ObservableCollection<Color> DefaultColors
        {
            get
            {
                IList<Color> colors =
                    new List<Color>(FdsChartUtilities.GetSeriesColors(Services.GetServiceOrThrow<IChartWrapper>()));
                // Moves SolidColor to the front, then, when it differs from the auto color, puts
                // AutoColor ahead of it: palette [A,B,C] with auto B and solid C becomes [C,A,B],
                // then [B,C,A]. Remove drops only the first occurrence and does nothing if the
                // color is absent.
                colors.Remove(SolidColor);
                colors.Insert(0, SolidColor);
                if (!IsAutomatic)
                {
                    colors.Remove(AutoColor);
                    colors.Insert(0, AutoColor);
                }
                return new ObservableCollection<Color>(colors);
            }
        }

        public AutoOrSolidColorOptionsViewModel(SolidColorSetting modelSetting, Model.Proxies.SeriesProxy series,
            IServiceProvider services) : base(series, services)
        {
            System.Diagnostics.Contracts.Contract.Requires(null != modelSetting);
            _autoColor = FdsChartUtilities.GetSeriesColor(series.SeriesAutoColorIndex,services.GetServiceOrThrow<IChartWrapper>());
            // An automatic setting starts with the auto color, so IsAutomatic starts true;
            // otherwise the stored color is used.
            _solidColor = CreateProperty(nameof(SolidColor), modelSetting.IsAutomatic ? AutoColor : modelSetting.Color);
        }

        public override ColorSettingType ColorSettingType => ColorSettingType.Solid;

        public override Task Apply()
        {
            return _series.SetColorAsync(new SolidColorSetting(IsAutomatic, SolidColor));
        }
    }
}
