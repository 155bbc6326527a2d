/*
 * Declares one factory that hands out a proxy object for each kind of model object the application
 * exposes, from the engines and charts down to properties, series infos and the drawing tool
 * manager. Price charts and price series have their own overloads that return more specific proxy
 * types, so the overload picked at compile time decides which proxy type the caller gets.
 */
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.Property;
using BelreVo.Platform.Application.ICS.Model.TechnicalParameters;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    public interface IProxyFactory
    {
        EngineProxy GetEngineProxy(ICS_Engine engine);

        ChartlistEngineProxy GetChartlistEngineProxy(ChartlistEngine clEngine);

        ChartProxy GetChartProxy(ICS_Chart chart);

        /// <summary>
        /// C# picks the overload from the static type, so a price chart held in a variable typed
        /// ICS_Chart still binds to the ChartProxy overload above.
        /// </summary>
        PriceChartProxy GetChartProxy(ICS_PriceChart chart);

        PlotProxy GetPlotProxy(ICS_Plot plot);

        SeriesProxy GetSeriesProxy(ICS_Series series);

        /// <summary>
        /// Same rule as the chart overloads: only a value statically typed ICS_PriceSeries gets a
        /// PriceSeriesProxy.
        /// </summary>
        PriceSeriesProxy GetSeriesProxy(ICS_PriceSeries series);

        DataProxy GetDataProxy(ICS_Data data);

        DataDimensionProxy GetDataDimensionProxy(IcsDataDimension dataDimension);

        GroupTechnicalParameterManagerProxy GetGroupTechnicalParameterManagerProxy(GroupTechnicalParameterManager technicalParameterManager);

        SeriesTechnicalParameterManagerProxy GetSeriesTechnicalParameterManagerProxy(SeriesTechnicalParameterManager technicalParameterManager);

        FdsChartPropertyProxy GetPropertyProxy(FdsChartProperty prop);

        FdsChartPropertyCategoryProxy GetPropertyCategoryProxy(BaseFdsChartPropertyCategory category);

        SeriesPropertiesCollectionProxy GetSeriesPropertiesCollectionProxy(SeriesFdsChartPropertyList seriesProps);

        FdsChartPropertyLibraryProxy GetPropertyLibraryProxy(PropertyLibrary library);

        SeriesGroupProxy GetSeriesGroupProxy(ICS_SeriesGroup seriesGroup);

        SeriesFdsChartPropertyInfoProxy GetSeriesPropertyInfoProxy(SeriesFdsChartPropertyInfo info);

        FDSStatsSeriesPropertyInfoProxy GetFDSStatsSeriesPropertyProxy(FdsStatsSeriesFdsChartPropertyInfo info);

        CorrelSeriesPropertyInfoProxy GetCorrelSeriespropertyProxy(CorrelSeriesFdsChartPropertyInfo info);

        DrawingToolManagerProxy GetDrawingToolManagerProxy(DrawingToolsManager drawingToolsManager);
    }
}
