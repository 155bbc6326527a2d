namespace BelreVo.Platform.Application.ICS.Application.Threading
{
    using BelreVo.Platform.Application.ICS.Model;
    #region imports

    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Windows.Threading;

    #endregion

    /// <summary>
    /// A TaskScheduler implementation that schedules TPL tasks on a WPF Dispatcher
    /// </summary>
    internal class DispatcherScheduler : TaskScheduler, ISynchronizableScheduler, IReentrantScheduler
    {
        #region MemberVariables

        private readonly Dispatcher _Dispatcher;
        private readonly ConcurrentQueue<ScheduledTask> _ScheduledTasks;

        private volatile bool _IsShutdown;

        private volatile Task _currentTask;

        /// <summary>
        /// <para>The task being currently executed by this scheduler</para>
        /// <para>May be <c>null</c> if no task is executing</para>
        /// </summary>
        public Task CurrentTask
        {
            get { return _currentTask; }
            private set { _currentTask = value; }
        }

        /// <summary>
        /// <para>Returns the maximum concurrency level this <see cref = "T:System.Threading.Tasks.TaskScheduler" /> is able to support.</para>
        /// <para>Always returns 1.</para>
        /// </summary>
        public override int MaximumConcurrencyLevel
        {
            get { return 1; }
        }

        /// <summary>
        /// <para>A flag that indicates whether the scheduler is currently synchronized.</para>
        /// </summary>
        private volatile bool _IsSynchronized;

        /// <summary>
        /// The thread this scheduler is synchronized on. Only valid when <see cref="_IsSynchronized"/> is <c>true</c>.
        /// </summary>
        private volatile Thread _SyncThread;

        /// <summary>
        /// Event indicating that a task was added to the underlying task queue.
        /// </summary>
        private EventHandler _TaskQueued;

        /// <summary>
        /// A flag that indicates whether this scheduler temporarily increased the reentrant task execution depth.
        /// </summary>
        private bool _SynchronizeIncreasedReentrancy;

        /// <summary>
        /// A strictly positive value that represents the maximum number of tasks that can be executed in a nested fashion.
        /// </summary>
        private int _MaximumReentrantDepth;

        /// <summary>
        /// The current depth of nested task execution.
        /// </summary>
        private int _ReentrantExecutionCount;

        #endregion

        #region Construction

        /// <summary>
        /// Constructs a task scheduler on the given <see cref="Dispatcher"/>.
        /// </summary>
        /// <param name="dispatcher">the dispatcher</param>
        public DispatcherScheduler(Dispatcher dispatcher)
        {
            if(dispatcher == null)
            {
                throw new ArgumentNullException("dispatcher");
            }

            // A starting depth of 1 allows only one draining pass at a time. A pass started from a
            // nested dispatcher frame while a task runs (count 1, depth 1) returns false, unless
            // IncreaseReentrancy or BeginSynchronize has raised the depth to 2.
            _MaximumReentrantDepth = 1;
            _Dispatcher = dispatcher;
            _ScheduledTasks = new ConcurrentQueue<ScheduledTask>();
        }
        #endregion

        #region Methods

        /// <summary>
        /// <para>Gets the <see cref="T:System.Threading.Tasks.Task" /> instances currently scheduled.<see cref="T:System.Threading.Tasks.Task" /> instances that are near to start in time, but have not yet started execution may have already been removed from <see cref = "GetScheduledTasks" />.</para>
        /// </summary>
        /// <returns>
        ///   <para>The scheduled tasks<see cref="T:System.Collections.Generic.IEnumerable`1" />.</para>
        /// </returns>
        protected override IEnumerable<Task> GetScheduledTasks()
        {
            // Removed and finished entries stay in the queue until dequeued, so only those still
            // scheduled are reported.
            return _ScheduledTasks.Where(t => t.IsScheduled).Select(t => t.Task);
        }

        /// <summary>
        /// <para>Queues a <see cref="T:System.Threading.Tasks.Task" /> to be executed on this scheduler.</para>
        /// </summary>
        /// <param name="task">
        ///   <para>The <see cref="T:System.Threading.Tasks.Task" /> to be queued.</para>
        /// </param>
        /// <exception cref = "InvalidOperationException" >The scheduler is shut down and the calling thread is not a background thread</exception>
        protected override void QueueTask(Task task)
        {
            // Only threads that are not background threads get this exception. Background threads
            // fall through to the silent return, so their task is dropped and never runs.
            if (_IsShutdown && !Thread.CurrentThread.IsBackground)
            {
                throw new InvalidOperationException("Dispatcher scheduler is shut down");
            }

            if (_IsShutdown)
            {
                return;
            }

            // The task is enqueued before BeginInvoke so the dispatcher callback finds it. Each
            // queued task posts one callback, but any callback drains the whole queue, so later
            // callbacks often find it empty and return false.
            _ScheduledTasks.Enqueue(new ScheduledTask(task));
            _Dispatcher.BeginInvoke(new Func<bool>(ExecuteQueuedTasks));
            // This is raised after the enqueue so that a synchronized listener can take the task
            // at once.
            OnTaskQueued();
        }
        /// <summary>
        /// Executes all queued tasks at the time the method is called.
        /// </summary>
        /// <returns>
        /// <c>true</c> if any task was executed, otherwise <c>false</c>
        /// </returns>
        private bool ExecuteQueuedTasks()
        {
            if (_IsShutdown)
            {
                return false;
            }

            // The reentrant depth will only be greater than 1 if re-entrancy is allowed
            // or if the reentrancy temporarily increased by the synchronization and still maintains a positive value.
            if (_ReentrantExecutionCount >= _MaximumReentrantDepth)
            {
                return false;
            }

            // Increment the execution count
            checked { _ReentrantExecutionCount++; }

            var executeTasks = false;

            // The thread check is repeated on every iteration. If synchronization starts or ends
            // during a drain, the loop stops and the remaining tasks stay queued for the right
            // thread.
            while (ShouldExecuteTasks() && _ScheduledTasks.TryDequeue(out var scheduledTask))
            {
                // TryFinish fails when TryDequeue already removed the entry to run the task
                // inline. This keeps the task from running twice.
                if(!scheduledTask.TryFinish())
                {
                    continue;
                }

                executeTasks |= TryExecuteTask(scheduledTask.Task);
            }

            // Decrement the execution count once we're done running all nested tasks.
            checked { _ReentrantExecutionCount--; }

            return executeTasks;
        }

        private bool ShouldExecuteTasks()
        {
            // In synchronized mode only the synchronizing thread may drain. Otherwise only the
            // dispatcher's own thread may.
            if (_IsSynchronized)
            {
                return Thread.CurrentThread == _SyncThread;
            }
            else
            {
                return _Dispatcher.CheckAccess();
            }
        }
        /// <summary>
        /// Tries to execute a task on the current thread. Updates the current task reference while the task executes.
        /// </summary>
        /// <param name="task">The task that should be executed.</param>
        /// <returns>
        ///   <c>true</c> if the task was executed, otherwise <c>false</c>.
        /// </returns>
        private bool TryExecuteTask(Task task)
        {
            // The previous task is restored rather than cleared, because executions nest.
            // BeginSynchronize relies on CurrentTask being non-null while an outer task is still
            // running.
            var prevTask = CurrentTask;
            CurrentTask = task;
            var execSucceeded = base.TryExecuteTask(task);
            CurrentTask = prevTask;

            return execSucceeded;
        }

        /// <summary>
        /// Must be called by the owner of this scheduler on shutdown of the executing thread.
        /// <para>Invokes all remaining tasks synchronously.</para>
        /// </summary>
        internal void Shutdown()
        {
            if (_IsShutdown)
            {
                return;
            }

            // The drain must come before the flag is set, because ExecuteQueuedTasks returns at
            // once after shutdown. It only runs tasks when called on the dispatcher thread, or on
            // the synchronizing thread.
            ExecuteQueuedTasks();
            _IsShutdown = true;
        }

        /// <summary>
        /// Attempts to remove a previously-scheduled <see cref="T:System.Threading.Tasks.Task"/> from the scheduler.
        /// <para>This method is primarily intended for <see cref="T:System.Threading.Tasks.Task"/> method inlining,
        /// and invoking it outside of inlining will usually incur more overheads than not removing the <see cref="T:System.Threading.Tasks.Task"/>.
        /// <usage>If the <see cref="T:System.Threading.Tasks.Task"/> was found in the queue, it may not be executed.</usage></para>
        /// </summary>
        /// <param name="task">The <see cref="T:System.Threading.Tasks.Task"/> to remove.</param>
        /// <returns>
        /// <c>true</c> if the <see cref="T:System.Threading.Tasks.Task"/> was successfully removed; otherwise, <c>false</c>
        /// </returns>
        protected override bool TryDequeue(Task task)
        {
            // This is a linear scan. The entry stays in the queue and only its state changes, so
            // the drain loop later skips it.
            var scheduledTask = _ScheduledTasks.FirstOrDefault(st => st.Task == task);
            return scheduledTask != null && scheduledTask.TryRemove();
        }

        /// <summary>
        /// <para>Attempts to execute the provided <see cref="T:System.Threading.Tasks.Task" /> on this scheduler.</para>
        /// </summary>
        /// <param name="task">
        ///   <para>A <see cref="T:System.Threading.Tasks.Task" /> object to be executed.</para>
        /// </param>
        /// <param name="taskWasPreviouslyQueued">
        ///   <para><c>true</c> if the task was previously handled; otherwise,<c>false</c>.</para>
        /// </param>
        /// <returns>
        ///   <para>A Boolean value indicating whether the task was executed inline or not.</para>
        /// </returns>
        /// <exception cref = "InvalidOperationException" >The scheduler is shut down and the calling thread is not a background thread</exception>
        protected override bool TryExecuteTaskInline(Task task, bool taskWasPreviouslyQueued)
        {
            if (_IsShutdown && !Thread.CurrentThread.IsBackground)
            {
                throw new InvalidOperationException("Dispatcher scheduler is shut down");
            }

            if(_IsShutdown)
            {
                return false;
            }

            // Inlining happens only on the dispatcher thread. A previously queued task must first
            // be claimed with TryDequeue so its queued entry cannot run as well.
            if (_Dispatcher.CheckAccess())
            {
                if(taskWasPreviouslyQueued && !TryDequeue(task))
                {
                    return false;
                }

                return TryExecuteTask(task);
            }

            return false;
        }
        #endregion

        #region ISynchronizableScheduler
        event EventHandler ISynchronizableScheduler.TaskQueued
        {
            add { _TaskQueued += value; }
            remove { _TaskQueued -= value; }
        }

        void ISynchronizableScheduler.BeginSynchronize()
        {
            if (_IsSynchronized)
            {
                throw new InvalidOperationException("DispatcherScheduler is already synchronized");
            }

            _IsSynchronized = true;
            _SyncThread = Thread.CurrentThread;

            // CurrentTask can only increase reentrancy on the scheduler's thread,
            // because it indicates that some task is currently being executed.
            if (Dispatcher.FromThread(_SyncThread) == _Dispatcher && CurrentTask != null)
            {
                checked { _MaximumReentrantDepth++; }
                _SynchronizeIncreasedReentrancy = true;

                // Reset the reentrancy level after the task has finished execution
                CurrentTask.ContinueWith(_ =>
                {
                    if(_SynchronizeIncreasedReentrancy)
                    {
                        _SynchronizeIncreasedReentrancy = false;
                        checked { _MaximumReentrantDepth--; }
                    }
                }, CancellationToken.None, TaskContinuationOptions.ExecuteSynchronously, TaskScheduler.Default);
            }

            // Without an extra synchronization event the schedule might stall
            if (Dispatcher.FromThread(_SyncThread) != _Dispatcher)
            {
                // Invoke blocks until the dispatcher thread has processed this empty operation.
                _Dispatcher.Invoke(() => { });
            }
        }

        void ISynchronizableScheduler.EndSynchronize()
        {
            // Calling this when not synchronized does not throw. It only clears the flag.
            _IsSynchronized = false;
            if(_SynchronizeIncreasedReentrancy)
            {
                _SynchronizeIncreasedReentrancy = false;
                checked { _MaximumReentrantDepth--; }
            }
        }

        bool ISynchronizableScheduler.RunTasksSynchronously()
        {
            return ExecuteQueuedTasks();
        }

        private void OnTaskQueued()
        {
            // The event is raised only in synchronized mode, where listeners are expected to call
            // RunTasksSynchronously.
            if (_IsSynchronized && !_IsShutdown)
            {
                _TaskQueued?.Invoke(this, EventArgs.Empty);
            }
        }

        #endregion

        #region IReentrantScheduler

        void IReentrantScheduler.IncreaseReentrancy()
        {
            // VerifyAccess throws off the dispatcher thread, so the depth is only changed from
            // that thread.
            _Dispatcher.VerifyAccess();
            checked { _MaximumReentrantDepth++; }
        }

        void IReentrantScheduler.DecreaseReentrancy()
        {
            _Dispatcher.VerifyAccess();
            // Calls must pair with IncreaseReentrancy. A depth of 0 would make every draining pass
            // return without running anything.
            checked { _MaximumReentrantDepth--; }
        }
        #endregion
    }
}
