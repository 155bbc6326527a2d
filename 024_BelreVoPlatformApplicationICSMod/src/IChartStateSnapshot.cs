namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// What a chart keeps of its state when the user switches to another chart type, so that
    /// switching back restores it.
    /// </summary>
    public interface IChartStateSnapshot
    {
    }
}
