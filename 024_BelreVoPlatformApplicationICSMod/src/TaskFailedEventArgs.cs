/*
 * Wraps a task that has already faulted for event handlers: the constructor requires a non-null
 * task whose status is Faulted, and the Task getter promises a non-null result.
 */
using System;
using System.Diagnostics.Contracts;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// EventArgs for Failed/Faulted task eventargs.
    /// </summary>
    public class TaskFailedEventArgs : EventArgs
    {
        private readonly Task _task;
        public Task Task
        {
            get 
            {
                Contract.Ensures(Contract.Result<Task>() != null);
                return _task;
            }
        }

        public TaskFailedEventArgs(Task task)
        {
            Contract.Requires(task != null);
            Contract.Requires(task.Status == TaskStatus.Faulted);
            _task = task;
        }
    }
}
