using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Core.LoggerExtensions;
using BelreVo.Platform.Application.ICS.Model;

namespace BelreVo.Platform.Application.ICS.Application.IcsChart
{
    /// <summary>
    /// An operation manager specific to the <see cref="ObservableViewModel"/> which manages the active state
    /// based on a count of queued operations.
    /// </summary>
    /// <seealso cref="BelreVo.Platform.Application.ICS.Core.ObservableBase" />
    internal class ObservableViewModelOperationManager : ObservableBase
    {
        /// <summary>
        /// The logger instance associated with the <see cref="ObservableViewModelOperationManager"/> class.
        /// </summary>
        private static readonly log4net.ILog Log = log4net.LogManager.GetLogger(typeof(ObservableViewModelOperationManager));

        #region Fields

        private readonly ICoordinator _coordinator;
        private readonly Queue<Operation> _operationsQueue;

        /// <summary>
        /// Increments once per enqueue and never resets, so tokens follow enqueue order and let a
        /// dequeue check that it removes the matching operation.
        /// </summary>
        private int _operationTokenCount;

        #endregion

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="ObservableViewModelOperationManager"/> class.
        /// </summary>
        /// <param name="coordinator">the current instance of <see cref="ICoordinator"/>.</param>
        public ObservableViewModelOperationManager(ICoordinator coordinator)
        {
            Contract.Requires(coordinator != null);

            this._operationsQueue = new Queue<Operation>();
            this._coordinator = coordinator;
        }

        #endregion

        #region public Porperties and Events

        /// <summary>
        /// The public property name for <see cref="HasOperations"/>.
        /// </summary>
        public const string HasOperationsPropertyName = "HasOperations";

        /// <summary>
        /// Gets a value indicating whether [ this instance has operations ] in the queue.
        /// If this value is <c>true</c> that means the owner of this object has a pending operation and can be considered <b>busy</b>.
        /// </summary>
        public bool HasOperations
        {
            get
            {
                // Raised through the property name constant on each enqueue and dequeue, so
                // bindings can show a busy state while anything is queued.
                return this._operationsQueue.Count > 0;
            }
        }

        #endregion
        #region Public Methods

        /// <summary>
        /// Adds an action to the queue to be dispatched to occur after all other queued operations have completed execution.
        /// </summary>
        /// <param name="operationAction">The action.</param>
        /// <returns>A task object representing the queued operation action</returns>
        public Task EnqueueOperation(Action operationAction)
        {
            Contract.Requires(operationAction != null);

            // The token is taken before building the operation so the cleanup closure removes
            // exactly this entry.
            var operationToken = GenerateNextOperationToken();
            // Dequeue runs after the action returns or throws, so the entry never stays queued.
            var dispatchOperationAction = new Action(() => { try { operationAction(); } finally { DequeueOperation(operationToken); } });
            var lastOperationTask = GetLastOperationTask();
            // Chained on the last queued task, so this action runs in order after the predecessor
            // finishes, whether it succeeded or not.
            var operation = new Operation(this._coordinator.ContinueOnUI(lastOperationTask, dispatchOperationAction,
                TaskContinuationOptions.None), operationToken);

            // Must be enqueued after GetLastOperationTask is read, otherwise the operation would
            // wait on itself.
            EnqueueOperationCore(operation);

            return operation.Task;
        }

        /// <summary>
        /// Adds an task to the queue to be dispatched to occur after all other queued operations have completed execution.
        /// </summary>
        /// <param name="operationTask">The task.</param>
        /// <returns>A task representing the queue handling of the specified operation task.</returns>
        public Task EnqueueOperation(Task operationTask)
        {
            Contract.Requires(operationTask != null);

            var operationToken = GenerateNextOperationToken();
            var lastOperationTask = GetLastOperationTask();
            // Cleanup waits for both the previous operation and the given task, so it runs on the UI
            // scheduler in queue order, whether they succeeded or not.
            var cleanupOperation = Task.Factory.ContinueWhenAll(
                new[] { lastOperationTask, operationTask },
                antecedentTasks => DequeueOperation(operationToken),
                System.Threading.CancellationToken.None,
                TaskContinuationOptions.ExecuteSynchronously,
                this._coordinator.UIScheduler
            );
            // The returned task is the cleanup itself, so a later operation never starts before
            // this one is dequeued, even when the previous operation failed.
            var overallOperation = new Operation(cleanupOperation, operationToken);

            EnqueueOperationCore(overallOperation);

            return overallOperation.Task;
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Dequeues an operation.
        /// </summary>
        /// <param name="expectedOperationToken">The expected operation token.</param>
        private void DequeueOperation(int expectedOperationToken)
        {
            // Assumes operations finish in enqueue order; the head is removed before the token is
            // checked.
            var operation = this._operationsQueue.Dequeue();

            // A mismatch means an operation finished ahead of an earlier one; the wrong entry has
            // already been removed when this throws.
            if (expectedOperationToken != operation.Token)
            {
                Log.CreateExceptionAndThrow<InvalidOperationException>(
                    string.Format(
                    "Tried to remove operation out of order. Expected token: '{0}' | Actual token: '{1}'",
                    expectedOperationToken,
                    operation.Token
                    ), (msg) => new InvalidOperationException(msg));
            }

            OnOperationsCountChanged();
        }

        private void EnqueueOperationCore(Operation operation)
        {
            Contract.Requires(operation != null);

            this._operationsQueue.Enqueue(operation);

            OnOperationsCountChanged();
        }

        private Task GetLastOperationTask()
        {
            var lastOperation = this._operationsQueue.LastOrDefault();

            // An empty queue yields a completed task so the first operation starts at once.
            return lastOperation != null ? lastOperation.Task : Tasks.NoOp;
        }

        private void OnOperationsCountChanged()
        {
            this.OnPropertyChanged(ObservableViewModelOperationManager.HasOperationsPropertyName);
        }

        private int GenerateNextOperationToken()
        {
            return this._operationTokenCount++;
        }

        #endregion Private Methods

        #region Private Classes

        /// <summary>
        /// Represents an operation which has a state of being busy.
        /// </summary>
        private class Operation
        {
            private readonly Task _task;
            private readonly int _token;

            /// <summary>
            /// Gets the task.
            /// </summary>
            /// <value>The task.</value>
            public Task Task { get { return _task; } }

            /// <summary>
            /// Gets the token.
            /// </summary>
            /// <value>The token.</value>
            public int Token { get { return _token; } }

            /// <summary>
            /// Initializes a new instance of the <see cref="Operation"/> class.
            /// </summary>
            /// <param name="task">The task.</param>
            /// <param name="token">The token.</param>
            public Operation(Task task, int token)
            {
                Contract.Requires(task != null);

                this._task = task;
                this._token = token;
            }
        }

        #endregion
    }
}
