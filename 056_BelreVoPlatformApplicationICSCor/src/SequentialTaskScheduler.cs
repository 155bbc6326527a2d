using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Core
{
    /// <summary>
    /// Scheduler used for running tasks sequentially.
    /// </summary>
    public class SequentialTaskScheduler : TaskScheduler
    {
        private readonly TaskScheduler _baseScheduler;

        private readonly Queue<Task> _tasks;
        private readonly object _queueLock;
        private Task _last;

        /// <summary>
        /// This reports one task at a time to the TPL. Ordering actually comes from chaining each
        /// task onto the previous one.
        /// </summary>
        public override int MaximumConcurrencyLevel { get { return 1; } }

        /// <summary>
        /// Constructs a sequential task scheduler with the default TaskScheduler backing it.
        /// </summary>
        public SequentialTaskScheduler() : this(TaskScheduler.Default) {}

        /// <summary>
        /// Constructs a sequential task scheduler with a custom host TaskScheduler.
        /// </summary>
        /// <param name="baseScheduler">The host TaskScheduler; it must not be null.</param>
        public SequentialTaskScheduler(TaskScheduler baseScheduler)
        {
            Contract.Requires(baseScheduler != null);

            _baseScheduler = baseScheduler;

            _tasks = new Queue<Task>();
            _queueLock = new object();
            // The chain starts from a completed no-op, so the first queued task runs immediately
            // on the base scheduler.
            _last = Tasks.NoOp;
        }

        /// <summary>
        /// Upon invocation, enqueues the passed task, and runs it with the last task returned (or a no-op task if it's the first task).
        /// </summary>
        protected override void QueueTask(Task task)
        {
            lock (_queueLock)
            {
                _tasks.Enqueue(task);

                // The continuation runs regardless of how the previous step ended, so one failing
                // task never stops the ones after it. The enqueue and the chaining share this lock
                // to keep the queue order and the run order the same.
                _last = _last.ContinueWith(_ => TryExecuteTask(task), _baseScheduler);
            }
        }

        /// <summary>
        /// Always returns false. We run tasks sequentially, and no task inlining is allowed.
        /// </summary>
        protected override bool TryExecuteTaskInline(Task task, bool taskWasPreviouslyQueued)
        {
            // Inlining would let a task run outside the chain and overlap with another, so it is
            // refused.
            return false;
        }

        // Dequeues the passed task and executes it on the base scheduler implementation.
        private bool TryExecuteTask(Task task)
        {
            Contract.Requires(task != null);

            lock (_queueLock)
            {
                // This removes the queue head, not the given task. That is only correct because
                // tasks run in exactly the order they were enqueued.
                _tasks.Dequeue();
            }

            return base.TryExecuteTask(task);
        }

        protected override IEnumerable<Task> GetScheduledTasks()
        {
            // The live queue is returned without the lock. Debuggers call this, and they tolerate
            // a changing collection.
            return _tasks;
        }
    }

}
