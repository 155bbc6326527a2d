/*
 * Pairs a SeriesProxy with the name shown for it; the constructor sets both, and their private
 * setters keep outside code from changing them.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ChartOptions.AnnotationManager
{
    internal class SeriesProxyWrapper : ObservableBase
    {
        public SeriesProxy Series { get; private set; }
        public string DisplayName { get; private set; }

        public SeriesProxyWrapper(SeriesProxy series, string displayName)
        {
            Series = series;
            DisplayName = displayName;
        }
    }
}
