namespace BelreVo.Platform.Application.ICS.Model.Property
{
    // Subclass to contain functionality required to make the stats property work.
    // Compared to the time property, a subclass should only be needed by stats because their
    // process is somewhat unique.
    public class StatsSeriesFdsChartProperty : SeriesFdsChartProperty
    {
        private FdsStatsSeriesFdsChartPropertyInfo _fdsStatsPropertyInfo
        {
            get {return this._propertyInfo as FdsStatsSeriesFdsChartPropertyInfo;}
        }
        internal StatsSeriesFdsChartProperty(ICS_State state, ICS_Series series, FdsStatsSeriesFdsChartPropertyInfo spi)
            : base(state, series, spi)
        {
        }

        // Stats link to another underlying which is either a tag or attribute. This is the attribute name.
        protected override string GetSeriesPropertyFormula(string undecoratedFormula)
        {
            // Custom stats take priority over the series' default stats attribute. Either way, the
            // property's stored formula text is ignored.
            string statsAttribute = _fdsStatsPropertyInfo.ShowCustomStats
                                        ? _fdsStatsPropertyInfo.CustomAttributeStats
                                        : _fdsStatsPropertyInfo.GetStatsAttribute(_parentSeries.GetDefaultSeriesInfo().getDefaultStats());

            return base.GetSeriesPropertyFormula(statsAttribute);
        }

        // We expect this property to need formula resets at response time because
        // it is built using an attribute that may not have been available before.
        protected override bool NeedsResetFormula
        {
            get { return true; }
        }
    }
}
