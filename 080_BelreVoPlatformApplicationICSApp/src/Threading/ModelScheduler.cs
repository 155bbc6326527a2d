using BelreVo.Platform.Application.ICS.Model;
namespace BelreVo.Platform.Application.ICS.Application.Threading
{
    #region imports
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Linq;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Diagnostics.Contracts;
    #endregion

    /// <summary>
    /// A <see cref="TaskScheduler" /> that schedules tasks on it's own dedicated <see cref="Thread" />.
    /// <para>Maintains a queue of <see cref="Task" /> instances and invokes them in the order in which they're scheduled, and on a dedicated
    /// thread, for the duration of the <see cref="Thread" />'s lifetime. The <see cref="TaskScheduler" /> may also be synchronized with the current
    /// <see cref="Thread" />, in which case all scheduler work will pend on the current <see cref="Thread" />.</para>
    /// <para>This <see cref="TaskScheduler" /> is used to marshal model work to a dedicated model worker <see cref="Thread" />.</para>
    /// </summary>
    internal class ModelScheduler : TaskScheduler, ISynchronizableScheduler, IDisposable
    {
        #region MemberVariables

        private readonly string _threadNameSuffix;

        private volatile bool _IsShutdown;
        private bool _IsDisposed;

        /// <summary>
        /// BlockingCollection defaults to a ConcurrentQueue, so tasks run in the order they were
        /// queued.
        /// </summary>
        private readonly BlockingCollection<ScheduledTask> _ScheduledTasks;
        private Thread _ModelThread;
        private volatile Task _currentTask;
        private CancellationTokenSource _ModelThreadCanceller;

        private volatile Thread _SyncThread;
        /// <summary>
        /// This lock guards the shutdown flag together with Add and CompleteAdding. An Add after
        /// CompleteAdding would throw InvalidOperationException.
        /// </summary>
        private readonly object _QueueLock;

        private volatile bool _IsSynchronized;
        /// <summary>
        /// Guards against nesting: a task that calls RunTasksSynchronously while a synchronous run
        /// is active gets false.
        /// </summary>
        private bool _IsRunningTasksSynchronously;

        private EventHandler _TaskQueued;

        #endregion

        #region Properties

        /// <summary>
        /// <para>The task being currently executed by this scheduler.</para>
        /// <para>May be <c>null</c> if no task is executing.</para>
        /// </summary>
        public Task CurrentTask
        {
            get { return _currentTask; }
            private set { _currentTask = value; }
        }

        /// <summary>
        /// <para>Returns the maximum concurrency level this <see cref="T:System.Threading.Tasks.TaskScheduler" /> is able to support.</para>
        /// <para>Always returns 1.</para>
        /// </summary>
        public override int MaximumConcurrencyLevel
        {
            get { return 1; }
        }
        #endregion

        #region Construction

        /// <summary>
        /// <para>Constructs a Scheduler shuttling work to a thread dedicated to this purpose.</para>
        /// </summary>
        /// <param name="threadNameSuffix">the suffix to add to the thread's name</param>
        internal ModelScheduler(string threadNameSuffix = "")
        {
            Contract.Requires(threadNameSuffix != null);

            _threadNameSuffix = threadNameSuffix;

            _QueueLock = new object();
            _ScheduledTasks = new BlockingCollection<ScheduledTask>();

            CreateModelThread();
        }
        #endregion

        #region Destructors

        #region IDisposable Members
        /// <summary>
        /// <para>Causes the <see cref="Thread" /> this <see cref="TaskScheduler" /> is running on to shut down.</para>
        /// </summary>
        public void Dispose()
        {
            Dispose(disposing: true);
        }

        /// <summary>
        /// <para>Disposes the <see cref="Thread" /> this <see cref="TaskScheduler" /> is running on.</para>
        /// <para>If not <paramref name="disposing" />, will harshly kill the <see cref="Thread" /> by chopping off it's legs with a rusty
        /// meat cleaver. Use the <see cref="Shutdown" /> method or <see cref="Dispose()" /> for a gentler, more PC approach.</para>
        /// </summary>
        /// <param name="disposing">if set to <c>true</c> do a graceful shutdown; otherwise, force
        /// shutdown. Only choose a non-graceful shutdown if you're out of options</param>
        protected virtual void Dispose(bool disposing)
        {
            // A graceful dispose runs Shutdown, which drains the queue and joins the worker.
            // Otherwise the worker thread is aborted.
            if (!_IsShutdown)
            {
                if (disposing)
                {                    
                    Shutdown();
                }
                else if (_ModelThread != null)
                {
                    _ModelThread.Abort();
                }
            }

            if (!_IsShutdown & disposing)
            {
                Shutdown();
            }

            if (!_IsDisposed)
            {
                // The collection is disposed once only, even if Dispose is called again.
                _ScheduledTasks.Dispose();
            }
            _IsDisposed = true;
        }
        #endregion

        #endregion

        /// <summary>
        /// <para>Completes adding to the queue and completes all outstanding tasks on the <see cref="Thread" /> before
        /// releasing resources</para>
        /// </summary>
        internal void Shutdown()
        {
            lock (_QueueLock)
            {
                // The flag and CompleteAdding are set under the queue lock, so QueueTask cannot
                // add between them.
                _IsShutdown = true;
                _ScheduledTasks.CompleteAdding();
            }

            // No cancel is requested, so the consuming loop first runs every remaining task and
            // ends only because adding is complete. Shutdown blocks until then.
            JoinModelThread(false);
        }

        #region TaskScheduler
        /// <summary>
        /// <para>Gets the <see cref="Task" /> instances currently scheduled.<see cref="Task" /> instances that are near to start in time,
        /// but have not yet started execution may have already been removed from <see cref="GetScheduledTasks" />. </para>
        /// </summary>
        /// <returns>
        ///   <para>A reference to the scheduled tasks.</para>
        /// </returns>
        protected override IEnumerable<Task> GetScheduledTasks()
        {
            return _ScheduledTasks.Where(st => st.IsScheduled).Select(st => st.Task);
        }

        /// <summary>
        /// <para>Queues a <see cref="Task" /> to be executed on this scheduler.</para>
        /// </summary>
        /// <param name="task">
        ///   <para>The <see cref="Task" /> to be queued.</para>
        /// </param>
        protected override void QueueTask(Task task)
        {
            lock (_QueueLock)
            {
                // After shutdown, queued tasks are dropped silently and never run.
                if (_IsShutdown)
                {
                    return;
                }
                _ScheduledTasks.Add(new ScheduledTask(task));
            }

            // This is raised outside the lock, so handlers that run tasks do not hold the queue
            // lock.
            OnTaskQueued();
        }

        /// <summary>
        /// <para>Attempts to remove a previously scheduled <see cref="Task" /> from the scheduler.</para>
        /// <para>This method is primarily intended for <see cref="Task" /> method inlining,
        /// and invoking it outside of inlining will usually incur more overheads than not removing the <see cref="Task" />.</para>
        /// <para>If the <see cref="Task" /> was found in the queue, it will not be executed.</para>
        /// </summary>
        /// <param name="task">
        ///   <para>The <see cref="Task" /> to remove.</para>
        /// </param>
        /// <returns>
        ///   <para>A Boolean value indicating whether the <see cref="Task" /> was successfully removed.</para>
        /// </returns>
        protected override bool TryDequeue(Task task)
        {
            // Enumerating the BlockingCollection does not take items out. The entry stays queued,
            // and only its state flips to Removed.
            var scheduledTask = _ScheduledTasks.FirstOrDefault(st => st.Task == task);
            return scheduledTask != null && scheduledTask.TryRemove();
        }

        /// <summary>
        /// <para>Attempts to execute the provided <see cref="Task" /> on the scheduler.</para>
        /// </summary>
        /// <param name="task">
        ///   <para>A <see cref="Task" /> object to be executed.</para>
        /// </param>
        /// <param name="taskWasPreviouslyQueued">
        ///   <para><c>true</c> if the Task was previously queued; otherwise, <c>false</c>.</para>
        /// </param>
        /// <returns>
        ///   <para>A Boolean value indicating whether the task was executed inline or not.</para>
        /// </returns>
        protected override bool TryExecuteTaskInline(Task task, bool taskWasPreviouslyQueued)
        {
            // Inlining is allowed only on the worker thread or on the synchronizing thread. A
            // queued task must be claimed with TryDequeue first, so it runs only once.
            if (CheckAccess())
            {
                if (!taskWasPreviouslyQueued || TryDequeue(task))
                {
                    return TryExecuteTask(task);
                }
            }

            return false;
        }
        #endregion

        #region Helpers

        #region Non-Public Helpers

        /// <summary>
        /// <para>Creates a new <see cref="Thread" /> to invoke the <see cref="Task" />s in this <see cref="ModelScheduler" />'s queue on.</para>
        /// </summary>
        /// <exception cref="OutOfMemoryException">
        ///<para>There is not enough memory available to start this thread.</para>
        ///</exception>
        private void CreateModelThread()
        {
            // No thread is created once the scheduler is shut down
            if (_IsShutdown)
            {
                return;
            }

            string threadName = "ICS Model Worker";
            if (string.Empty != _threadNameSuffix)
            {
                threadName = string.Format("{0}: {1}", threadName, _threadNameSuffix);
            }

            // A fresh canceller is needed for each thread, because JoinModelThread disposes and
            // clears the previous one.
            _ModelThreadCanceller = new CancellationTokenSource();

            _ModelThread = new Thread(ExecuteTaskLoop);
            // The apartment state can only be set before Start.
            _ModelThread.SetApartmentState(ApartmentState.STA);
            _ModelThread.Name = threadName;
            _ModelThread.Start();
        }

        /// <summary>
        /// <para>Waits for the <see cref="_ModelThread" /> to terminate.</para>
        /// <param name="cancel">
        /// <para>Set <c>true</c> in order to cancel thread execution before joining.</para>
        /// </param>
        /// </summary>
        /// <exception cref="ThreadStateException">The thread has not been started.</exception>
        private void JoinModelThread(bool cancel)
        {
            // The thread might have not been created yet if we're disposing
            // the scheduler right after it was created.
            if (_ModelThread == null)
            {
                return;
            }

            if (cancel)
            {
                // Cancelling stops the consuming loop after the current task, without draining.
                // Pending tasks stay queued for RunTasksSynchronously.
                _ModelThreadCanceller.Cancel();
            }

            _ModelThread.Join();
            _ModelThreadCanceller.Dispose();

            // Clearing these lets CreateModelThread start a new worker. CheckAccess then no longer
            // matches the old thread.
            _ModelThread = null;
            _ModelThreadCanceller = null;
        }

        /// <summary>
        /// <para>Executed on the dedicated thread to consume all tasks as long as their are task's enqueued.</para>
        /// </summary>
        private void ExecuteTaskLoop()
        {
            // Gets all current and future items from the blocking collection until the _modelThreadCanceller.Token
            // signals to stop
            var enumerable = _ScheduledTasks.GetConsumingEnumerable(_ModelThreadCanceller.Token);

            // The loop ends either when the canceller fires, through the exception caught below,
            // or when adding is complete and the queue is empty.
            try
            {
                foreach (var scheduledTask in enumerable)
                {
                    // False when TryDequeue removed the entry so the task could run inline.
                    if(!scheduledTask.TryFinish())
                    {
                        continue;
                    }
                    TryExecuteTask(scheduledTask.Task);
                }
            }
            catch (OperationCanceledException)
            {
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
            // The previous task is restored because inline execution can nest inside a running
            // task.
            var prevTask = CurrentTask;
            CurrentTask = task;
            var execSucceeded = base.TryExecuteTask(task);
            CurrentTask = prevTask;

            return execSucceeded;
        }

        #endregion

        #region Internal Methods

        /// <summary>
        /// <para>Checks to see if current thread is the Model's worker thread.</para>
        /// </summary>
        /// <returns>
        ///   <para><c>true</c> if access is allowed; otherwise, <c>false</c>.</para>
        /// </returns>
        internal bool CheckAccess()
        {
            // True on the worker thread, or on the synchronizing thread while synchronized.
            return _ModelThread == Thread.CurrentThread ||
                   (_IsSynchronized && _SyncThread == Thread.CurrentThread);
        }
        #endregion

        #endregion

        #region ISynchronizableScheduler Members

        /// <summary>
        /// Event indicating that a task was added to the underlying task queue.
        /// </summary>
        event EventHandler ISynchronizableScheduler.TaskQueued
        {
            add { _TaskQueued += value; }
            remove { _TaskQueued -= value; }
        }

        /// <summary>
        /// Begins the synchronization mode.
        /// <para>
        /// Before the synchronization begins the scheduler will shut down
        /// the model worker thread it owns.
        /// </para>
        /// </summary>
        /// <remarks>
        /// Synchronization mode allows you to execute all
        /// tasks on the current <see cref="Thread" />, which is useful for testing
        /// and cases in which a persistent non-GUI thread is undesirable.
        /// </remarks>
        /// <exception cref="InvalidOperationException">Thrown if <see cref="ISynchronizableScheduler.BeginSynchronize"/> is called twice in a row</exception>
        void ISynchronizableScheduler.BeginSynchronize()
        {
            if (_IsSynchronized)
            {
                throw new InvalidOperationException("ModelScheduler is already synchronized");
            }
            // The worker is stopped before the flag is set, so the worker and the synchronizing
            // thread never consume the queue at the same time.
            JoinModelThread(true);
            _SyncThread = Thread.CurrentThread;
            _IsSynchronized = true;
        }

        /// <summary>
        /// Ends the synchronization mode.
        /// <para>
        /// Creates a new model worker thread if one was previously terminated.
        /// </para>
        /// </summary>
        void ISynchronizableScheduler.EndSynchronize()
        {
            _IsSynchronized = false;
            // No worker is started if the scheduler has already been shut down.
            CreateModelThread();
        }

        /// <summary>
        /// Executes all <see cref="Task">ModelScheduler's Tasks</see> in the queue.
        /// </summary>
        /// <returns><c>true</c> if any task was executed, otherwise <c>false</c></returns>
        bool ISynchronizableScheduler.RunTasksSynchronously()
        {
            // A nested call made from a task this method is running returns false at once.
            if (_IsRunningTasksSynchronously)
            {
                return false;
            }

            _IsRunningTasksSynchronously = true;

            var executeTasks = false;

            // TryTake does not block and returns false once the queue is empty.
            while (_ScheduledTasks.TryTake(out var scheduledTask))
            {
                if (!scheduledTask.TryFinish())
                {
                    continue;
                }

                executeTasks |= TryExecuteTask(scheduledTask.Task);
            }

            _IsRunningTasksSynchronously = false;

            return executeTasks;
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
    }
}
