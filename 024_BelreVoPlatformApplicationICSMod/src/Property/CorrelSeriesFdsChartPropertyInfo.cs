/*
 * Series property info that adds one observable setting, the correlation mode, registered under
 * the CorrelationMode name. CorrelSeriesFdsChartProperty reads this mode to choose which series
 * mapping name goes into its formula.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;

namespace BelreVo.Platform.Application.ICS.Model.Property
{
    public class CorrelSeriesFdsChartPropertyInfo : SeriesFdsChartPropertyInfo
    {
        public static readonly string CorrelationModePropertyName = "CorrelationMode";

        private readonly ObservableProperty<CorrelationModeType> _correlationMode;

        public CorrelSeriesFdsChartPropertyInfo(ICS_State state, FdsChartPropertyDefinition def, bool editable) : base(state, def, editable)
        {
            // Starts in Automatic, so until it is changed the chart property picks the mapping
            // name from the parent series' comps.
            _correlationMode = CreateProperty(CorrelationModePropertyName, CorrelationModeType.Automatic);
        }

        public CorrelationModeType CorrelationMode
        {
            get { return _correlationMode.Value; }
            set { _correlationMode.Value = value; }
        }
    }
}
