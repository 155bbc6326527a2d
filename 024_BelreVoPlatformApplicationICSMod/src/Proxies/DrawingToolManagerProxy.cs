/*
 * Lets callers drive a drawing-tools manager. The active tools list and the crosshair flag are
 * exposed as bound values, and each command is queued on the model thread. Activating or
 * deactivating a tool uses the non-dirtying path. Toggling stretch and the removals use this
 * class's own scheduling, which passes the manager's SetChartDirty call as the dirtying step.
 */
namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    using BelreVo.Platform.Application.ICS.Core;
    using BelreVo.Platform.Application.ICS.General.Drawings;
    using System.Threading.Tasks;

    public class DrawingToolManagerProxy : ModelProxy
    {
        public const string ActiveDrawingToolsPropertyName = "ActiveDrawingTools";
        public const string IsCrosshairActivePropertyName = "IsCrosshairActive";

        private readonly DrawingToolsManager _ToolManager;
        private readonly BoundCollectionProperty<DrawingTools> _activeDrawingTools;
        private readonly BoundProperty<bool> _isCrosshairActive;

        public NotifyingReadOnlyObservableCollection<DrawingTools> ActiveDrawingTools => _activeDrawingTools.Value;

        public bool IsCrosshairActive => _isCrosshairActive.Value;

        public DrawingToolManagerProxy(DrawingToolsManager toolMan, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(toolMan, coordinator, proxyFactory)
        {
            _ToolManager = toolMan;
            _activeDrawingTools = BindCollection<DrawingTools>(ActiveDrawingToolsPropertyName, _ToolManager, ActiveDrawingToolsPropertyName);
            _isCrosshairActive = BindProperty<bool>(IsCrosshairActivePropertyName, _ToolManager, DrawingToolsManager.IsCrosshairActivePropertyName);
        }

        public Task ActivateDrawingToolAsync(DrawingTools tool)
        {
            return NonChartDirtyActionOnModelThread(() => _ToolManager.ActivateDrawingTool(tool));
        }

        public Task DeactivateDrawingToolAsync(DrawingTools tool)
        {
            return NonChartDirtyActionOnModelThread(() => _ToolManager.DeactivateDrawingTool(tool));
        }

        public Task ToggleStretchDrawingToolAsync(SeriesProxy drawingTool)
        {
            // The name is read on the caller's thread before scheduling, so only the string
            // reaches the model thread. A null drawingTool therefore throws here rather than
            // inside the queued task.
            var dataItemId = drawingTool.Name;
            return ChartDirtyActionOnModelThread(() => _ToolManager.ToggleStretchDrawingTool(dataItemId));
        }

        public Task RemoveDrawingToolAsync(SeriesProxy drawingTool)
        {
            // The name is captured before scheduling, in the same way as in the stretch toggle.
            var dataItemId = drawingTool.Name;
            return ChartDirtyActionOnModelThread(() => _ToolManager.RemoveDrawingTool(dataItemId));
        }

        /// <summary>
        /// This removes tools by type rather than by a single series name.
        /// </summary>
        public Task RemoveAllTickerBasedToolsWithTypeAsync(DrawingTools type)
        {
            return ChartDirtyActionOnModelThread(() => _ToolManager.RemoveAllTickerBasedToolsWithType(type));
        }

        public Task RemoveAllDrawingToolsAsync()
        {
            return ChartDirtyActionOnModelThread(() => _ToolManager.RemoveAllDrawingTools());
        }

        /// <summary>
        /// Routes through ProxyHelper with the manager's own SetChartDirty as the dirtying
        /// callback, so stretch toggles and removals flag this manager's chart.
        /// </summary>
        protected Task ChartDirtyActionOnModelThread(System.Action actionToExecute)
        {
            return ProxyHelper.ScheduleModelDirtyingChartAction(Coordinator, actionToExecute, () => _ToolManager.SetChartDirty());
        }
    }
}
