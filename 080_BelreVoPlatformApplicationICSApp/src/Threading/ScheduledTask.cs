namespace BelreVo.Platform.Application.ICS.Application.Threading
{
    using System;
    using System.Threading;
    using System.Threading.Tasks;

    /// <summary>
    /// Wrapper for <see cref="Task"/> objects which enqueues these objects and adds
    /// the ability to remove and finish a scheduled task in a thread-safe manner,
    /// so on dequeue operations the tasks can be invoked if and only if
    /// they are were not removed in the meantime.
    /// </summary>
    internal class ScheduledTask
    {
        /// <summary>
        /// The state only moves away from Scheduled, to either Removed or Finished, never back. So
        /// at most one of TryRemove and TryFinish succeeds for an instance.
        /// </summary>
        private const int Scheduled = 0;
        private const int Removed = 1;
        private const int Finished = 2;

        readonly Task _Task;
        int _State;

        /// <summary>
        /// Gets a value indicating whether this task is scheduled.
        /// </summary>
        /// <value>
        /// 	<c>true</c> if scheduled; otherwise, <c>false</c>.
        /// </value>
        public bool IsScheduled
        {
            get
            {
                // A volatile read so the latest state written by another thread is seen.
                return Thread.VolatileRead(ref _State) == Scheduled;
            }
        }

        public ScheduledTask(Task task)
        {
            if (task == null)
            {
                throw new ArgumentNullException("task");
            }
            _Task = task;

            _State = Scheduled;
        }

        /// <summary>
        /// Tries to mark this instance as Removed thread-safely.
        /// Use this method to mark the scheduled task as removed.
        /// </summary>
        /// <returns><c>true</c> if succeeds, otherwise <c>false</c></returns>
        public bool TryRemove()
        {
            // CompareExchange returns the old value. The call succeeded only if that value was
            // Scheduled.
            return Interlocked.CompareExchange(ref _State, Removed, Scheduled) == Scheduled;
        }

        /// <summary>
        /// Tries to mark this instance as Finished thread-safely.
        /// Use this method to mark the scheduled task as finished.
        /// </summary>
        /// <returns><c>true</c> if succeeds, otherwise <c>false</c></returns>
        public bool TryFinish()
        {
            return Interlocked.CompareExchange(ref _State, Finished, Scheduled) == Scheduled;
        }

        /// <summary>
        /// Gets the <see cref="Task"/> object that is associated with this instance.
        /// </summary>
        /// <value>
        /// The wrapped <see cref="Task"/> object.
        /// </value>
        public Task Task
        {
            get { return _Task; }
        }
    }

}
