/*
 * Runs a setup action, starts a task, and when that task ends runs a success or failure action on
 * the coordinator's model scheduler. It returns a task that finishes like the started one.
 */
using System;
using System.Diagnostics.Contracts;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Model.Logging
{
    public class TaskWrapper
    {
        private readonly ICoordinator _coordinator;

        public TaskWrapper(ICoordinator coordinator)
        {
            Contract.Requires(coordinator != null);
            _coordinator = coordinator;
        }

        /*
         * This task wrapper helps wrap tasks with some actions that are executed predictably on the model scheduler.  Code becomes cleaner because we do not have to worry about 
         * flattening the task.
         */
        public Task WrapTask(Action preTaskAction, Func<Task> getTaskFunc, Action postTaskAction, bool runWrappedTaskOnModel = true, Action taskFailedAction = null, bool runPreTaskActionUnwrapped = false)
        {
            Contract.Requires(preTaskAction != null);
            Contract.Requires(getTaskFunc != null);
            Contract.Requires(postTaskAction != null);
            // The pre action runs synchronously on the calling thread before the task is created.
            // getTaskFunc must return a non-null task, or attaching the continuation throws.
            preTaskAction();
            return getTaskFunc().ContinueWith(t2 =>
            {
                // A cancelled task is not faulted, so postTaskAction also runs after cancellation;
                // taskFailedAction runs only for faults.
                if (!t2.IsFaulted)
                {
                    postTaskAction();
                } else if (taskFailedAction != null)
                {
                    taskFailedAction();
                }
                // Returning the task itself and calling Unwrap makes the result carry the started
                // task's outcome, so its exceptions still reach the caller. An exception thrown by
                // postTaskAction or taskFailedAction faults the result instead.
                return t2;
            }, _coordinator.ModelScheduler).Unwrap();
        }
        public Task<T> WrapTask<T>(Action preTaskAction, Func<Task<T>> getTaskFunc, Action postTaskAction, bool runWrappedTaskOnModel = true, Action taskFailedAction = null, bool runPreTaskActionUnwrapped = false)
        {
            Contract.Requires(preTaskAction != null);
            Contract.Requires(getTaskFunc != null);
            Contract.Requires(postTaskAction != null);
            preTaskAction();
            // Same flow as the non-generic overload; the unwrapped Task<T> yields the started
            // task's result.
            return getTaskFunc().ContinueWith(t2 =>
            {
                if (!t2.IsFaulted)
                {
                    postTaskAction();
                }
                else if (taskFailedAction != null)
                {
                    taskFailedAction();
                }
                return t2;
            }, _coordinator.ModelScheduler).Unwrap();
        }
    }
}
