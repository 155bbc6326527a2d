/*
 * Builds the formula for a correlation statistic on one chart series. The base class renders the
 * formula first. Then the placeholders for the second data set are replaced by a mapping base name
 * taken from the parent series. The correlation mode on the matching info object chooses between
 * the ID-based and the series-based name, and Automatic decides from the parent's comps.
 */
using System;
using System.Linq;
using System.Text;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;

namespace BelreVo.Platform.Application.ICS.Model.Property
{
    public class CorrelSeriesFdsChartProperty : SeriesFdsChartProperty
    {
        private CorrelSeriesFdsChartPropertyInfo _correlationPropertyInfo
        {
            // Typed view of the base class's info object; the constructor accepts only a
            // CorrelSeriesFdsChartPropertyInfo, which it hands to the base.
            get { return _propertyInfo as CorrelSeriesFdsChartPropertyInfo; }
        }

        internal CorrelSeriesFdsChartProperty(
            ICS_State state,
            ICS_Series series,
            CorrelSeriesFdsChartPropertyInfo spi) 
            : base(state, series, spi) {}

        protected override string GetSeriesPropertyFormula(string undecoratedFormula)
        {
            var sb = new StringBuilder(base.GetSeriesPropertyFormula(undecoratedFormula));
            string mappingBaseName;
            switch (_correlationPropertyInfo.CorrelationMode)
            {
                case CorrelationModeType.First2IDs:
                    mappingBaseName = SeriesHelpers.GetNextIDSeriesMappingBaseName(_parentSeries);
                    break;
                case CorrelationModeType.First2Series:
                    mappingBaseName = SeriesHelpers.GetNextSeriesMappingBaseName(_parentSeries);
                    break;
                case CorrelationModeType.Automatic:
                    // Automatic picks the ID-based name for a non-comp series that has comps, and
                    // the series-based name otherwise, including for every comp series.
                    if (!(_parentSeries is ICS_CompSeries) && _parentSeries.GetComps().Any())
                    {
                        // do IRA
                        mappingBaseName = SeriesHelpers.GetNextIDSeriesMappingBaseName(_parentSeries);
                    }
                    else
                    {
                        // do AIRA
                        mappingBaseName = SeriesHelpers.GetNextSeriesMappingBaseName(_parentSeries);
                    }
                    break;
                default:
                    // Any other CorrelationModeType value ends formula building with
                    // InvalidOperationException.
                    throw new InvalidOperationException();
            }
            // StringBuilder.Replace swaps every occurrence; with a mapping base name of M,
            // <YDATA+1> becomes MY and <XDATA+1> becomes MX.
            sb.Replace("<YDATA+1>", mappingBaseName + "Y");
            sb.Replace("<XDATA+1>", mappingBaseName + "X");
            return sb.ToString();
        }
        
        protected override bool NeedsResetFormula
        {
            get { return true; }
        }
    }
}
