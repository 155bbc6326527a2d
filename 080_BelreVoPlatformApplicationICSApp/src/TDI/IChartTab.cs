namespace BelreVo.Platform.Application.ICS.Application.TDI
{
    using IO;

    /// <summary>
    /// The members of ChartTab that its callers use through the service; ChartTab implements it.
    /// </summary>
    public interface IChartTab
    {
        string Label { get; }
        FilePathInfo Chart { get; }
        FilePathInfo WorkingChart { get; }
        bool IsHidden { get; }
        bool IsLocked { get; }
    }
}
