using BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars;
using System;

namespace BelreVo.Platform.Application.ICS.Application.Services
{
    /// <summary>
    /// The members of ChartActivatedService that its callers use through the service; ChartActivatedService implements it.
    /// </summary>
    public interface IChartActivatedService
    {
        void OnActivated(object sender, EventArgs e);
        void AddTopToolbar(TopToolbarViewModel topToolbar);
        void RemoveTopToolbar(TopToolbarViewModel topToolbar);
        void Cancel();
    }
}
