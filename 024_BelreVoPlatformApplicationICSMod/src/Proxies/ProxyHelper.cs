using System;
using System.Threading.Tasks;

using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.Proxies;

using Diag = System.Diagnostics;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    /// <summary>
    /// Utility library for proxy marshalls.
    /// </summary>
    public class ProxyHelper
    {
        /// <summary>
        /// Schedules a <see cref="Task"/> to run and dirty the chart afterwards on model thread.
        /// </summary>
        /// <param name="coordinator">The coordinator of the corresponding model instance.</param>
        /// <param name="actionToExecute">Action to execute asynchronously on model thread.</param>
        /// <param name="dirtyChart">Action to dirty the chart to register an update request.</param>
        /// <returns>
        /// A <see cref="Task"/> representing the proxy marshalling.
        /// </returns>
        public static Task ScheduleModelDirtyingChartAction(ICoordinator coordinator, Action actionToExecute, Action dirtyChart)
        {
            Diag.Contracts.Contract.Requires(coordinator != null);
            Diag.Contracts.Contract.Requires(dirtyChart != null);
            Diag.Contracts.Contract.Requires(actionToExecute != null);

            return ScheduleOperationDirtyingChartAction(coordinator, actionToExecute, dirtyChart, OperationBehavior.None);
        }

        /// <summary>
        /// Schedules a <see cref="Task"/> to run and dirty the chart afterwards on model thread.
        /// </summary>
        /// <param name="coordinator">The coordinator of the corresponding model instance.</param>
        /// <param name="actionToExecute">Action to execute asynchronously on model thread.</param>
        /// <param name="dirtyChart">Action to dirty the chart to register an update request.</param>
        /// <param name="behavior">The behavior for scheduling.</param>
        /// <param name="operName">The name of the operation.</param>
        /// <returns>
        /// A <see cref="Task"/> representing the proxy marshalling.
        /// </returns>
        public static Task ScheduleOperationDirtyingChartAction(ICoordinator coordinator, Action actionToExecute, Action dirtyChart, OperationBehavior behavior = OperationBehavior.None, string operName = "DirtyingChart")
        {
            Diag.Contracts.Contract.Requires(coordinator != null);
            Diag.Contracts.Contract.Requires(dirtyChart != null);
            Diag.Contracts.Contract.Requires(actionToExecute != null);

            // The dirty action runs after the work inside the same scheduled operation, so the
            // chart is marked dirty only once the change has been applied, and not at all if the
            // action throws.
            return coordinator.ScheduleOperation(() =>
            {
                actionToExecute();
                dirtyChart();
            }, behavior, operName);
        }
        public static Task<T> ScheduleOperationDirtyingChartAction<T>(ICoordinator coordinator, Func<T> funcToExecute, Action dirtyChart, OperationBehavior behavior = OperationBehavior.None, string operName = "DirtyingChart")
        {
            Diag.Contracts.Contract.Requires(coordinator != null);
            Diag.Contracts.Contract.Requires(dirtyChart != null);
            Diag.Contracts.Contract.Requires(funcToExecute != null);

            return coordinator.ScheduleOperation(() => 
                {
                    // The result is captured before dirtying so the returned value reflects the
                    // function's own outcome, not anything the dirty step changes.
                    T retval = funcToExecute();
                    dirtyChart();
                    return retval;
                }, behavior, operName);
        }

        public static Task<T> ScheduleModelDirtyingChartAction<T>(ICoordinator coordinator, Func<T> funcToExecute, Action dirtyChart)
        {
            Diag.Contracts.Contract.Requires(coordinator != null);
            Diag.Contracts.Contract.Requires(dirtyChart != null);
            Diag.Contracts.Contract.Requires(funcToExecute != null);

            return ScheduleOperationDirtyingChartAction(coordinator, funcToExecute, dirtyChart, OperationBehavior.None);
        }
    }
}
