namespace BelreVo.Platform.Application.ICS.Application.Shell
{
    /// <summary>
    /// What the shell shows: the chart application, the chart-list editor or a batch job's monitor.
    /// </summary>
    public enum ApplicationMode
    {
        Chart,
        ChartlistEditor,
        BatchJob
    }
}
