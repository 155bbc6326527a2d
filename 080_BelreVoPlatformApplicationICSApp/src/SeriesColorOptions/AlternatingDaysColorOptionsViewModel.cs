/*
 * Edits a series color setting that alternates between two colors by day, holding both colors as
 * observable properties seeded from the model setting. DefaultColors builds the list of swatches
 * offered to the user. Apply sends a new AlternatingDaysColorSetting with the current colors to
 * the series proxy.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.SeriesColorSettings;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Application.SeriesColorOptions
{
    public class AlternatingDaysColorOptionsViewModel : SeriesColorOptionViewModel
    {
        private readonly ObservableProperty<System.Windows.Media.Color> _color1;
        private readonly ObservableProperty<System.Windows.Media.Color> _color2;

        public System.Windows.Media.Color Color1
        {
            get { return _color1.Value; }
            set { _color1.Value = value; }
        }

        public System.Windows.Media.Color Color2
        {
            get { return _color2.Value; }
            set { _color2.Value = value; }
        }

        public ObservableCollection<System.Windows.Media.Color> DefaultColors
        {
            get
            {
                // The palette is reversed, then Color2 and Color1 are appended if absent, then the
                // list is reversed back, so custom colors lead as Color1, Color2: palette [A,B,C]
                // with Color1 X and Color2 Y becomes [C,B,A,Y,X] and is returned as [X,Y,A,B,C]. A
                // color already in the palette keeps its place.
                IList<System.Windows.Media.Color> colors =
                    new List<System.Windows.Media.Color>(FdsChartUtilities.GetSeriesColors(Services.GetServiceOrThrow<IChartWrapper>()).Reverse());
                if (!colors.Contains(Color2))
                {
                    colors.Add(Color2);
                }
                if (!colors.Contains(Color1))
                {
                    colors.Add(Color1);
                }
                return new ObservableCollection<System.Windows.Media.Color>(colors.Reverse());
            }
        }

        public AlternatingDaysColorOptionsViewModel(AlternatingDaysColorSetting modelSetting, Model.Proxies.SeriesProxy series, IServiceProvider services) : base(series, services)
        {
            System.Diagnostics.Contracts.Contract.Requires(null != modelSetting);
            _color1 = CreateProperty<System.Windows.Media.Color>(nameof(Color1), modelSetting.Color1);
            _color2 = CreateProperty<System.Windows.Media.Color>(nameof(Color2), modelSetting.Color2);
        }

        public override ColorSettingType ColorSettingType => ColorSettingType.AlternatingDays;

        public override Task Apply()
        {
            // Returns the proxy's task so the caller can await the write.
            return _series.SetColorAsync(new AlternatingDaysColorSetting(Color1, Color2));
        }
    }
}
