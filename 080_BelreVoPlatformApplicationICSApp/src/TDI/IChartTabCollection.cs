namespace BelreVo.Platform.Application.ICS.Application.TDI
{

    /// <summary>
    /// The application's tabs, in order, with the active one; ChartTabCollection implements it.
    /// </summary>
    public interface IChartTabCollection : System.Collections.Generic.IEnumerable<IChartTab>, System.ComponentModel.INotifyPropertyChanged, System.Collections.Specialized.INotifyCollectionChanged
    {
        bool IsVisible { get; }
        IChartTab Active { get; }
        int Count { get; }
        IChartTab this[int index] { get; }
        bool Contains(IChartTab tab);
        int IndexOf(IChartTab tab);
    }
}
