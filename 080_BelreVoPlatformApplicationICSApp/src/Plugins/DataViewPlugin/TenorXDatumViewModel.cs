/*
 * Tenor axis cell that shows the value as TenorFriendlyNamer text, black on white, while still
 * sorting on the number.
 */
using System.Windows.Media;

using BelreVo.Platform.Application.ICS.Model.ChartTypes.YieldCurve;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.DataViewPlugin
{
    public class TenorXDatumViewModel : BaseDatumViewModel
    {
        public TenorXDatumViewModel(double data) : base(data, TenorFriendlyNamer.Friendlyize(data), Colors.Black, Colors.White)
        {
        }
    }
}
