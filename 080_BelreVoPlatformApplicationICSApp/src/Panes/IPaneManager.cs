namespace BelreVo.Platform.Application.ICS.Application.Panes
{
    using System;
    using BelreVo.Platform.Application.ICS.Model.Proxies;

    /// <summary>
    /// The members of PaneManager that its callers use through the service; PaneManager implements it.
    /// </summary>
    public interface IPaneManager
    {
        PaneCollection Panes { get; }
        bool IsLoaded { get; }
        void Load(IServiceProvider services, EngineProxy engine, ChartlistEngineProxy chartlistEngine);
        void ShowPane(string paneId);
        void CreatePanes(ChartProxy chart);
    }
}
