namespace BelreVo.Platform.Application.ICS.Application.TDI
{

    /// <summary>
    /// The members of ChartTabCollection that its callers use through the service; ChartTabCollection implements it.
    /// </summary>
    public interface IChartTabCollection
    {
        bool IsVisible { get; }
        IChartTab Active { get; }
        int Count { get; }
        IChartTab this[int index] { get; }
        bool Contains(IChartTab tab);
        int IndexOf(IChartTab tab);
    }
}
