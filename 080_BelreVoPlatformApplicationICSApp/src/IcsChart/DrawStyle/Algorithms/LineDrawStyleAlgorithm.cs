namespace BelreVo.Platform.Application.ICS.Application.IcsChart.DrawStyle.Algorithms
{
    using BelreVo.Platform.Application.ICS.Application.FdsChart;
    using BelreVo.Platform.Application.ICS.Model;

    /// <summary>
    /// Line needs no nested data children; series children are still set by the base class.
    /// </summary>
    public sealed class LineDrawStyleAlgorithm : DrawStyleAlgorithm
    {
        public LineDrawStyleAlgorithm(AlgorithmApplyDrawStyleParameters parameters)
            : base(parameters)
        {
        }

        protected override void StructureDataChildren(IcsSeriesViewModel seriesPresenter)
        {
            // There is no special handling here. The only necessary set in the default implementation is in 'SetChildrenOfSeriesParents'
        }
    }
}
