using System;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General.Drawings;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing
{
    /// <summary>
    ///     A basic non interactive drawing viewmodel.
    /// </summary>
    public sealed class BasicNonInteractiveDrawingToolViewModel : DrawingToolViewModel
    {
        #region Constructors

        public BasicNonInteractiveDrawingToolViewModel
            (
                IServiceProvider services,
                DrawingToolManagerProxy toolManager,
                DrawingTools tool,
                ChartProxy chart
            )
            : base(services, toolManager, tool, chart)
        {
        }

        #endregion
        #region Methods

        /// <summary>
        ///     Does nothing; this tool has no active state to toggle.
        /// </summary>
        /// <returns>An already completed task.</returns>
        public override Task ToggleActiveAsyncTask()
        {
            // Overrides the toggle to return an already completed task, so callers can await it
            // the same way as for other tools.
            return Tasks.NoOp;
        }

        #endregion
    }
}
