/*
 * Empty abstract base that PlotBehavior and SeriesBehavior derive from.
 */
namespace BelreVo.Platform.Application.ICS.General.ChartTypeBehavior
{
    public abstract class ChartTypeBehaviorBase
    {
        protected ChartTypeBehaviorBase()
        {
        }
    }
}
