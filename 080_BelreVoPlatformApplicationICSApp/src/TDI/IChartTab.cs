namespace BelreVo.Platform.Application.ICS.Application.TDI
{
    using IO;

    /// <summary>
    /// A tab of the charting application: the chart it shows and how it is shown; ChartTab implements it.
    /// </summary>
    public interface IChartTab : System.ComponentModel.INotifyPropertyChanged
    {
        string Label { get; }
        FilePathInfo Chart { get; }
        FilePathInfo WorkingChart { get; }
        bool IsHidden { get; }
        bool IsLocked { get; }
    }
}
