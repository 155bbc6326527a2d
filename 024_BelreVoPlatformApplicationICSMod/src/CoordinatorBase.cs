using System;
using System.Diagnostics.Contracts;
using System.Diagnostics.CodeAnalysis;
using System.Threading;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.Core;


namespace BelreVo.Platform.Application.ICS.Model
{
	/// <summary>
	///   Abstract base class for all coordinator objects.
	/// </summary>
	/// <remarks>
	///   <para>
	///     This class provides the common helper methods that are used by all coordinators.
	///   </para>
	///   <para>
	///     The common methods defined by this class provide each sub-class the ability to ensure that their operations
	///     occur on the correct thread (e.g. UI thread vs. model thread) and the ability to synchronize the model and
	///     UI threads. Your coordinator sub-class is still in charge of choosing the correct thread for its operation.
	///   </para>
	/// </remarks>
	///
	public abstract class CoordinatorBase : ICoordinator,
		IOperationManager
	{
		private readonly OperationManager _operationManager;
		private const string DefaultOperationName = "Anonymous Operation";

		/// <summary>
		///   Initializes a new instance of the CoordinatorBase class.
		/// </summary>
		///
		protected CoordinatorBase()
		{
			_operationManager = new OperationManager(this);
		}

		/// <summary>
		///   Gets the task scheduler instance used to execute tasks that need to occur on the model thread.
		/// </summary>
		///
		/// <value>
		///   The model TaskScheduler instance to be used for all tasks.
		/// </value>
		///
		public abstract TaskScheduler ModelScheduler
		{
			get;
		}

		/// <summary>
		///   Gets the task scheduler instance used to execute tasks that need to occur on the UI/dispatcher thread.
		/// </summary>
		///
		/// <value>
		///   The UI/Dispatcher TaskScheduler instance to be used for all tasks.
		/// </value>
		///
		public abstract TaskScheduler UIScheduler
		{
			get;
		}

		/// <summary>
		///   Gets the SynchronizationContext instance used to execute all operations that require access to the model thread.
		/// </summary>
		///
		protected abstract SynchronizationContext ModelSynchronizationContext { get; }

		/// <summary>
		///   Gets the SynchronizationContext instance used to execute all operations that require access to the UI thread.
		/// </summary>
		///
		protected abstract SynchronizationContext UISynchronizationContext { get; }

		/// <summary>
		///   A check to determine if the calling thread currently has access to the object model and data structures
		///   accessed in it.
		/// </summary>
		///
		/// <returns>
		///   True if the current threads has access to the model, otherwise false.
		/// </returns>
		///
		/// <seealso cref="VerifyModelAccess"/>
		///
		public abstract bool CheckModelAccess();

		/// <summary>
		///   A check to determine if the calling thread currently is the UI thread.
		/// </summary>
		///
		/// <returns>
		///   True if the current thread is the UI thread, otherwise false.
		/// </returns>
		///
		/// <seealso cref="VerifyUIAccess"/>
		///
		public abstract bool CheckUIAccess();

		/// <summary>
		///   An event that notifies when an operation (task) faults.
		/// </summary>
		///
		public event EventHandler<TaskFailedEventArgs> TaskFailed;

		/// <summary>
		///   Verifies that the calling thread has access to the model.
		/// </summary>
		///
		/// <exception cref="System.InvalidOperationException">
		///   Thrown if the context is invalid (Calling thread doesn't have access to the model).
		/// </exception>
		///
		public void VerifyModelAccess()
		{
			if (!CheckModelAccess()) {
				throw new InvalidOperationException("Attempted to access the model from an invalid context");
			}
		}

		/// <summary>
		///   Verifies that the calling thread is the UI thread.
		/// </summary>
		///
		/// <exception cref="System.InvalidOperationException">
		///   Thrown if the context is invalid (Calling thread is not the UI thread).
		/// </exception>
		///
		public void VerifyUIAccess()
		{
			if (!CheckUIAccess()) {
				throw new InvalidOperationException("Attempted to access the UI from an invalid context");
			}
		}

		/// <summary>
		///   Schedules the specified action to be run on the model thread.
		/// </summary>
		///
		/// <param name="a">
		///   Action to execute on the model thread.
		/// </param>
		///
		/// <returns>
		///   A new task representing the work to be done.
		/// </returns>
		///
		public Task ScheduleOnModel(
			Action a,
			TaskCreationOptions options)
		{
			if (a == null) {
				throw new ArgumentNullException("a");
			}

			// Model-thread work is routed through the operation manager so it is tracked as an
			// operation with no special behavior. The UI overloads start their task directly,
			// without going through it.
			return _operationManager.ScheduleOperation(
				() => ScheduleOnModelImpl(a, options),
				OperationBehavior.None,
				DefaultOperationName);
		}

		private Task ScheduleOnModelImpl(
			Action a,
			TaskCreationOptions options)
		{
			var attempt = new ActionWithSyncContext(a, ModelSynchronizationContext);
			var t = new Task(attempt.Run, options);
			PrepareTask(t);
			t.Start(ModelScheduler);
			return t;
		}

		/// <summary>
		///   Schedules the specified function to be run on the model thread.
		/// </summary>
		///
		/// <typeparam name="T">
		///   The result type of the function to be scheduled.
		/// </typeparam>
		///
		/// <param name="f">
		///   Function to execute on the model thread.
		/// </param>
		///
		/// <returns>
		///   A new task representing the work to be done.
		/// </returns>
		///
		public Task<T> ScheduleOnModel<T>(
			Func<T> f,
			TaskCreationOptions options)
		{
			if (f == null) {
				throw new ArgumentNullException("f");
			}

			return _operationManager.ScheduleOperation(
				() => ScheduleOnModelImpl(f, options),
				OperationBehavior.None,
				DefaultOperationName);
		}

		private Task<T> ScheduleOnModelImpl<T>(
			Func<T> f,
			TaskCreationOptions options)
		{
			var attempt = new FuncWithSyncContext<T>(f, ModelSynchronizationContext);
			var t = new Task<T>(attempt.Run, options);
			PrepareTask(t);
			t.Start(ModelScheduler);
			return t;
		}

		/// <summary>
		///   Schedules the specified action to be run on the UI thread.
		/// </summary>
		///
		/// <param name="a">
		///   Action to execute on the UI thread.
		/// </param>
		///
		/// <returns>
		///   A new task representing the work to be done.
		/// </returns>
		///
		public Task ScheduleOnUI(
			Action a,
			TaskCreationOptions options)
		{
			if (a == null) {
				throw new ArgumentNullException("a");
			}

			var attempt = new ActionWithSyncContext(a, UISynchronizationContext);
			var t = new Task(attempt.Run, options);
			PrepareTask(t);
			t.Start(UIScheduler);
			return t;
		}

		/// <summary>
		///   Schedules the specified function to be run on the UI thread.
		/// </summary>
		///
		/// <typeparam name="T">
		///   The result type of the function to be scheduled.
		/// </typeparam>
		///
		/// <param name="f">
		///   Function to execute on the UI thread.
		/// </param>
		///
		/// <returns>
		///   A new task representing the work to be done.
		/// </returns>
		///
		/// <seealso cref="ScheduleOnUI"/>
		///
		public Task<T> ScheduleOnUI<T>(
			Func<T> f,
			TaskCreationOptions options)
		{
			if (f == null) {
				throw new ArgumentNullException("f");
			}

			var attempt = new FuncWithSyncContext<T>(f, UISynchronizationContext);
			var t = new Task<T>(attempt.Run, options);
			PrepareTask(t);
			t.Start(UIScheduler);
			return t;
		}

		/// <summary>
		///   Continues the specified task with the specified action to be run on the model thread.
		/// </summary>
		///
		/// <param name="t">
		///   Task to continue.
		/// </param>
		///
		/// <param name="a">
		///   Action to execute on the model thread.
		/// </param>
		///
		/// <returns>
		///   A new task representing the work to be done.
		/// </returns>
		///
		public Task ContinueOnModel(
			Task t,
			Action a,
			TaskContinuationOptions options)
		{
			if (t == null) {
				throw new ArgumentNullException("t");
			}

			if (a == null) {
				throw new ArgumentNullException("a");
			}

			var attempt = new ActionWithSyncContext(a, ModelSynchronizationContext);
			var next = t.ContinueWith(attempt.Continue, CancellationToken.None, options, ModelScheduler);
			PrepareTask(next);
			return next;
		}

		/// <summary>
		///   Continues the specified task with the specified action to be run on the model thread.
		/// </summary>
		///
		/// <typeparam name="T">
		///   The result type of the task to be continued.
		/// </typeparam>
		///
		/// <param name="t">
		///   Task to continue.
		/// </param>
		///
		/// <param name="a">
		///   Action to execute on the model thread.
		/// </param>
		///
		/// <returns>
		///   A new task representing the work to be done.
		/// </returns>
		///
		/// <exception cref="ArgumentNullException">
		///   Thrown if the specified task or action is null.
		/// </exception>
		///
		public Task<T> ContinueOnModel<T>(
			Task<T> t,
			Action<T> a,
			TaskContinuationOptions options)
		{
			if (t == null) {
				throw new ArgumentNullException("t");
			}

			if (a == null) {
				throw new ArgumentNullException("a");
			}

			var attempt = new ActionWithSyncContext<T>(a, ModelSynchronizationContext);
			// The explicit delegate type picks the ContinueWith overload that returns a task of T,
			// so the returned task carries the original result forward.
			Func<Task<T>, T> func = attempt.Continue;
			var next = t.ContinueWith(func, CancellationToken.None, options, ModelScheduler);
			PrepareTask(next);
			return next;
		}

		/// <summary>
		///   Continues the specified task with the specified function to be run on the model thread.
		/// </summary>
		///
		/// <typeparam name="T">
		///   The result type of the function to be scheduled.
		/// </typeparam>
		///
		/// <param name="t">
		///   Task to continue.
		/// </param>
		///
		/// <param name="f">
		///   Function to execute on the model thread.
		/// </param>
		///
		/// <returns>
		///   A new task representing the work to be done.
		/// </returns>
		///
		public Task<T> ContinueOnModel<T>(
			Task t,
			Func<T> f,
			TaskContinuationOptions options)
		{
			if (t == null) {
				throw new ArgumentNullException("t");
			}

			if (f == null) {
				throw new ArgumentNullException("f");
			}

			var attempt = new FuncWithSyncContext<T>(f, ModelSynchronizationContext);
			Func<Task, T> func = attempt.Continue;
			var next = t.ContinueWith(func, CancellationToken.None, options, ModelScheduler);
			PrepareTask(next);
			return next;
		}

		/// <summary>
		///   Continues the specified task with the specified function to be run on the model thread.
		/// </summary>
		///
		/// <typeparam name="TOriginal">
		///   The result type of the task to be continued.
		/// </typeparam>
		///
		/// <typeparam name="T">
		///   The result type of the function to be executed.
		/// </typeparam>
		///
		/// <param name="t">
		///   Task to continue.
		/// </param>
		///
		/// <param name="f">
		///   Function to execute on the model thread.
		/// </param>
		///
		/// <returns>
		///   A new task representing the work to be done.
		/// </returns>
		///
		public Task<T> ContinueOnModel<TOriginal, T>(
			Task<TOriginal> t,
			Func<TOriginal, T> f,
			TaskContinuationOptions options)
		{
			if (t == null) {
				throw new ArgumentNullException("t");
			}

			if (f == null) {
				throw new ArgumentNullException("f");
			}

			var attempt = new FuncWithSyncContext<TOriginal, T>(f, ModelSynchronizationContext);
			Func<Task<TOriginal>, T> func = attempt.Continue;
			var next = t.ContinueWith(func, CancellationToken.None, options, ModelScheduler);
			PrepareTask(next);
			return next;
		}

		/// <summary>
		///   Continues the specified task with the specified action to be run on the UI thread.
		/// </summary>
		///
		/// <param name="t">
		///   Task to continue.
		/// </param>
		///
		/// <param name="a">
		///   Action to execute on the UI thread.
		/// </param>
		///
		/// <returns>
		///   A new task representing the work to be done.
		/// </returns>
		///
		public Task ContinueOnUI(
			Task t,
			Action a,
			TaskContinuationOptions options)
		{
			if (t == null) {
				throw new ArgumentNullException("t");
			}

			if (a == null) {
				throw new ArgumentNullException("a");
			}

			var attempt = new ActionWithSyncContext(a, UISynchronizationContext);
			var next = t.ContinueWith(attempt.Continue, CancellationToken.None, options, UIScheduler);
			PrepareTask(next);
			return next;
		}

		/// <summary>
		///   Continues the specified task with the specified action to be run on the UI thread.
		/// </summary>
		///
		/// <typeparam name="T">
		///   The result type of the task to be continued.
		/// </typeparam>
		///
		/// <param name="t">
		///   Task to continue.
		/// </param>
		///
		/// <param name="a">
		///   Action to execute on the UI thread.
		/// </param>
		///
		/// <returns>
		///   A new task representing the work to be done.
		/// </returns>
		///
		public Task<T> ContinueOnUI<T>(
			Task<T> t,
			Action<T> a,
			TaskContinuationOptions options)
		{
			if (t == null) {
				throw new ArgumentNullException("t");
			}

			if (a == null) {
				throw new ArgumentNullException("a");
			}

			var attempt = new ActionWithSyncContext<T>(a, UISynchronizationContext);
			Func<Task<T>, T> func = attempt.Continue;
			var next = t.ContinueWith(func, CancellationToken.None, options, UIScheduler);
			PrepareTask(next);
			return next;
		}

		/// <summary>
		///   Continues the specified task with the specified function to be run on the UI thread.
		/// </summary>
		///
		/// <typeparam name="T">
		///   The result type of the function to be scheduled.
		/// </typeparam>
		///
		/// <param name="t">
		///   Task to continue.
		/// </param>
		///
		/// <param name="f">
		///   Function to execute on the UI thread.
		/// </param>
		///
		/// <returns>
		///   A new task representing the work to be done.
		/// </returns>
		///
		public Task<T> ContinueOnUI<T>(
			Task t,
			Func<T> f,
			TaskContinuationOptions options)
		{
			if (t == null) {
				throw new ArgumentNullException("t");
			}

			if (f == null) {
				throw new ArgumentNullException("f");
			}

			var attempt = new FuncWithSyncContext<T>(f, UISynchronizationContext);
			Func<Task, T> func = attempt.Continue;
			var next = t.ContinueWith(func, CancellationToken.None, options, UIScheduler);
			PrepareTask(next);
			return next;
		}

		/// <summary>
		///   Continues the specified task with the specified function to be run on the UI thread.
		/// </summary>
		///
		/// <typeparam name="TOriginal">
		///   The result type of the task to be continued.
		/// </typeparam>
		///
		/// <typeparam name="T">
		///   The result type of the function to be executed.
		/// </typeparam>
		///
		/// <param name="t">
		///   Task to continue.
		/// </param>
		///
		/// <param name="f">
		///   Function to execute on the UI thread.
		/// </param>
		///
		/// <returns>
		///   A new task representing the work to be done.
		/// </returns>
		///
		public Task<T> ContinueOnUI<TOriginal, T>(
			Task<TOriginal> t,
			Func<TOriginal, T> f,
			TaskContinuationOptions options)
		{
			if (t == null) {
				throw new ArgumentNullException("t");
			}

			if (f == null) {
				throw new ArgumentNullException("f");
			}

			var attempt = new FuncWithSyncContext<TOriginal, T>(f, UISynchronizationContext);
			Func<Task<TOriginal>, T> func = attempt.Continue;
			var next = t.ContinueWith(func, CancellationToken.None, options, UIScheduler);
			PrepareTask(next);
			return next;
		}

		/// <summary>
		///   Perform additional task setup to add common functionality to all tasks.
		/// </summary>
		///
		/// <param name="t">
		///   Task that needs initial setup done on it.
		/// </param>
		///
		protected virtual void PrepareTask(Task t)
		{
			// Every task produced by this class goes through here before it is started or
			// returned, so each one gets the fault-reporting continuation. An override that does
			// not call the base version drops TaskFailed for those tasks.
			Contract.Requires(t != null);

			// Advanced notice to the subscriber of this event that we encountered a problem
			// with one of our tasks. This is here primarily for debugging and diagnostics
			//
			t.ContinueWith(
				ant => OnTaskFailed(new TaskFailedEventArgs(ant)),
				CancellationToken.None,
				TaskContinuationOptions.OnlyOnFaulted,
				UIScheduler);
		}

		/// <summary>
		///   Raises the TaskFailed event.
		/// </summary>
		///
		/// <param name="e">
		///   Event arguments to provide with this event. This should be an instance of the TaskFailedEventArgs
		///   class with the TaskFailedEventArgs.Task property assigned an instance of the task that fails.
		/// </param>
		///
		/// <seealso cref="TaskFailed"/>
		///
		protected virtual void OnTaskFailed(TaskFailedEventArgs e)
		{
			Contract.Requires(e != null);

			// The handler is copied to a local first so that an unsubscribe between the null check
			// and the call cannot leave a null delegate to invoke.
			var handler = TaskFailed;
			if (handler != null)
				handler(this, e);
		}

		public Task ScheduleOperation(
			Action a,
			OperationBehavior behavior,
			string operationName)
		{
			// No null check is made here, unlike ScheduleOnModel. A null delegate is only found
			// when the action or function is invoked on the model thread.
			return _operationManager.ScheduleOperation(
				() => ScheduleOnModelImpl(a, TaskCreationOptions.None),
				behavior,
				operationName);
		}

		public Task<T> ScheduleOperation<T>(
			Func<T> f,
			OperationBehavior behavior,
			string operationName)
		{
			return _operationManager.ScheduleOperation(
				() => ScheduleOnModelImpl(f, TaskCreationOptions.None),
				behavior,
				operationName);
		}

		/// <summary>
		///   Starts the given Task on the UI thread.
		/// </summary>
		/// <param name="t">
		///   Task that needs to be started on the UI thread.
		/// </param>
		///
		public void StartOnUI(Task t)
		{
			// Preparation happens before the task is started, so a task that faults right away
			// still has its fault-reporting continuation attached. Start throws when the task was
			// already started.
			PrepareTask(t);
			t.Start(UIScheduler);
		}

		/// <summary>
		///   Starts the given Task on the model thread.
		/// </summary>
		/// <param name="t">
		///   Task that needs to be started on the model thread.
		/// </param>
		///
		public void StartOnModel(Task t)
		{
			PrepareTask(t);
			t.Start(ModelScheduler);
		}

		protected bool IsSynchronized
		{
			// This is false until Synchronize has been called for the first time. After that it is
			// true both while the block is starting up and while it is fully synchronized.
			get { return _SyncState != null && _SyncState.IsSynchronized; }
		}

		/// <summary>
		///   A helper method that synchronizes the UI and model threads so that they don't run in parallel. Use this
		///   in conjunction with AllowUIReentrancy to enable reentrancy while the synchronized block is active.
		/// </summary>
		///
		/// <exception cref="System.InvalidOperationException">
		///   Thrown if called from a thread other than the UI thread.
		/// </exception>
		///
		/// <exception cref="System.NotSupportedException">
		///   Thrown if either scheduler does not support synchronizing.
		/// </exception>
		///
		/// <returns>
		///   An IDisposable that ends and releases the synchronization state when disposed.
		/// </returns>
		///
		public IDisposable Synchronize()
		{
			VerifyUIAccess();

			// The state is created lazily on the first call and then reused. Its constructor
			// throws NotSupportedException when either scheduler cannot synchronize, and in that
			// case the field stays null, so IsSynchronized stays false.
			if (_SyncState == null) {
				_SyncState = new SynchronizationState(this);
			}

			return _SyncState.Enter();
		}

		/// <summary>
		///   Helper method to allow the UI scheduler to run tasks reentrantly.
		/// </summary>
		///
		/// <exception cref="System.InvalidOperationException">
		///   Thrown if trying to call this from the wrong thread.
		/// </exception>
		///
		/// <exception cref="System.NotSupportedException">
		///   Thrown if the UI scheduler does not support reentrancy.
		/// </exception>
		///
		/// <returns>
		///   An IDisposable that decreases the reentrancy of the UI scheduler when disposed.
		/// </returns>
		///
		public IDisposable AllowUIReentrancy()
		{
			VerifyUIAccess();

			var scheduler = UIScheduler as IReentrantScheduler;
			if (scheduler == null) {
				throw new NotSupportedException("This coordinator's UI scheduler does not support reentrancy");
			}

			// Every call raises the reentrancy count by one, and the returned handle lowers it
			// once when disposed. Calls must be balanced, and the handle must be disposed on the
			// UI thread it came from.
			scheduler.IncreaseReentrancy();
			return new DisposableHandle(scheduler.DecreaseReentrancy);
		}

		/// <summary>
		///   Helper method, see <see cref="AllowUIReentrancy"/>, for the model thread.
		/// </summary>
		///
		/// <exception cref="System.InvalidOperationException">
		///   Thrown if trying to call this from the wrong thread.
		/// </exception>
		///
		/// <exception cref="System.NotSupportedException">
		///   Thrown if the model scheduler does not support reentrancy.
		/// </exception>
		///
		/// <returns>
		///   An IDisposable that decreases the reentrancy of the model scheduler when disposed.
		/// </returns>
		///
		public IDisposable AllowModelReentrancy()
		{
			VerifyModelAccess();

			var scheduler = ModelScheduler as IReentrantScheduler;
			if (scheduler == null) {
				throw new NotSupportedException("This coordinator's model scheduler does not support reentrancy");
			}

			// This is the same pairing rule as AllowUIReentrancy, but for the model scheduler. The
			// caller must already hold model access.
			scheduler.IncreaseReentrancy();
			return new DisposableHandle(scheduler.DecreaseReentrancy);
		}

		private SynchronizationState _SyncState;

		/// <summary>
		///   An event that can be used to track when an operation (not task) with a specific behavior begins.
		/// </summary>
		///
		/// <seealso cref="OperationBehavior"/>
		///
		public event EventHandler<OperationBehaviorEventArgs> BehaviorBegun
		{
			add { _operationManager.BehaviorBegun += value; }
			remove { _operationManager.BehaviorBegun -= value; }
		}

		/// <summary>
		///   An event that can be used to track when an operation (not task) with a specific behavior ends.
		/// </summary>
		///
		/// <seealso cref="OperationBehavior"/>
		///
		public event EventHandler<OperationBehaviorEventArgs> BehaviorCompleted
		{
			add { _operationManager.BehaviorCompleted += value; }
			remove { _operationManager.BehaviorCompleted -= value; }
		}

		/// <summary>
		///   Add callbacks that are run when an operation (not task) with a given behavior begins and end (done).
		/// </summary>
		/// <remarks>
		///   This must be called from the UI thread. To remove them you need to call
		///   <see cref="RemoveBehaviorCallbacks"/>.
		/// </remarks>
		///
		/// <param name="behavior">
		///   Behavior of the operation the callback is intended for.
		/// </param>
		///
		/// <param name="onBehaviorBegun">Callback to run when the operation begins.</param>
		/// <param name="onBehaviorCompleted">Callback to run when the operation ends.</param>
		///
		public void AddBehaviorCallbacks(OperationBehavior behavior, Action onBehaviorBegun, Action onBehaviorCompleted)
		{
			VerifyUIAccess();
			_operationManager.AddBehaviorCallbacks(behavior, onBehaviorBegun, onBehaviorCompleted);
		}

		/// <summary>
		///   Add a callback that is run when an operation (not task) with a given behavior begins.
		/// </summary>
		/// <remarks>
		///   This must be called from the UI thread. To remove this callback you need to call
		///   <see cref="RemoveBehaviorBegunCallback"/>.
		/// </remarks>
		///
		/// <param name="behavior">
		///   Behavior of the operation the callback is intended for.
		/// </param>
		///
		/// <param name="onBehaviorBegun">Callback to run when the operation begins.</param>
		///
		public void AddBehaviorBegunCallback(OperationBehavior behavior, Action onBehaviorBegun)
		{
			VerifyUIAccess();
			_operationManager.AddBehaviorBegunCallback(behavior, onBehaviorBegun);
		}

		/// <summary>
		///   Removes a callback that is run when an operation (not task) with a given behavior begins.
		/// </summary>
		/// <remarks>
		///   This must be called from the UI thread.
		/// </remarks>
		///
		/// <param name="behavior">
		///   Behavior of the operation the callback is intended for.
		/// </param>
		///
		/// <param name="toRemove">
		///   The behavior callback to remove from the behavior callbacks list.
		/// </param>
		///
		public void RemoveBehaviorBegunCallback(OperationBehavior behavior, Action toRemove)
		{
			VerifyUIAccess();
			_operationManager.RemoveBehaviorBegunCallback(behavior, toRemove);
		}

		/// <summary>
		///   Add a callback that is run when an operation (not task) with a given behavior ends (done).
		/// </summary>
		/// <remarks>
		///   This must be called from the UI thread. To remove this callback
		///   you need to call <see cref="RemoveBehaviorDoneCallback"/>.
		/// </remarks>
		///
		/// <param name="behavior">
		///   Behavior of the operation the callback is intended for.
		/// </param>
		///
		/// <param name="onBehaviorDone">Callback to run when the operation ends.</param>
		///
		public void AddBehaviorDoneCallback(OperationBehavior behavior, Action onBehaviorDone)
		{
			VerifyUIAccess();
			_operationManager.AddBehaviorDoneCallback(behavior, onBehaviorDone);
		}

		/// <summary>
		///   Removes a callback that is run when an operation (not task) with a given behavior ends (done).
		/// </summary>
		/// <remarks>
		///   This must be called from the UI thread.
		/// </remarks>
		///
		/// <param name="behavior">
		///   Behavior of the operation the callback is intended for.
		/// </param>
		///
		/// <param name="toRemove">
		///   The behavior callback to remove from the behavior callbacks list.
		/// </param>
		///
		public void RemoveBehaviorDoneCallback(OperationBehavior behavior, Action toRemove)
		{
			VerifyUIAccess();
			_operationManager.RemoveBehaviorDoneCallback(behavior, toRemove);
		}

		/// <summary>
		///   Removes the begin and end callbacks registered for a behavior.
		/// </summary>
		/// <remarks>
		///   This must be called from the UI thread.
		/// </remarks>
		///
		/// <param name="behavior">
		///   Behavior of the operation the callback is intended for.
		/// </param>
		///
		/// <param name="onBegin">
		///   The begin callback to remove.
		/// </param>
		///
		/// <param name="onEnd">
		///   The end callback to remove.
		/// </param>
		///
		public void RemoveBehaviorCallbacks(OperationBehavior behavior, Action onBegin, Action onEnd)
		{
			VerifyUIAccess();
			_operationManager.RemoveBehaviorCallbacks(behavior, onBegin, onEnd);
		}

		private class SynchronizationState
		{
			public bool IsSynchronized
			{
				get { return _SynchronizeState != SynchronizeState.Normal; }
			}

			public SynchronizationState(CoordinatorBase coordinator)
			{
				if (coordinator == null) {
					throw new ArgumentNullException("coordinator");
				}

				if (!(coordinator.UIScheduler is ISynchronizableScheduler)) {
					throw new NotSupportedException("This coordinator's UI scheduler does not support synchronizing");
				}

				if (!(coordinator.ModelScheduler is ISynchronizableScheduler)) {
					throw new NotSupportedException("This coordinator's model scheduler does not support synchronizing");
				}

				_Coordinator = coordinator;
				// The thread that first calls Synchronize is recorded once and kept for this
				// object's life, because the state is cached on the coordinator. Synchronize
				// checks UI access before it gets here, so this is the UI thread.
				_SyncThread = Thread.CurrentThread;
				_UI = (ISynchronizableScheduler) coordinator.UIScheduler;
				_Model = (ISynchronizableScheduler) coordinator.ModelScheduler;
			}

			public IDisposable Enter()
			{
				// The block begins only on the transition from zero to one. Nested Synchronize
				// calls just raise the count, and each returned handle lowers it once when
				// disposed.
				if (_SyncCount == 0) {
					BeginSynchronizedBlock();
				}

				++_SyncCount;

				return new DisposableHandle(Exit);
			}

			private void Exit()
			{
				--_SyncCount;

				// Only the outermost handle ends the block, and only when the begin sequence has
				// reached Synchronized. Disposing a nested handle, or the last handle while a
				// begin is still draining, just lowers the count.
				if (_SyncCount != 0 || _SynchronizeState != SynchronizeState.Synchronized) {
					return;
				}

				EndSynchronizedBlock();
			}

			private void BeginSynchronizedBlock()
			{
				Contract.Requires(_SynchronizeState != SynchronizeState.Synchronized);

				// Re-enter.  If we're already synchronizing, just run this thread and be done.
				//
				if (_SynchronizeState == SynchronizeState.Synchronizing) {
					RunTasksSynchronously();
					return;
				}

				// Start the synchronized block on both schedulers.
				//
				_UI.BeginSynchronize();
				_Model.BeginSynchronize();

				// Run whatever is already queued before hooking up to new tasks.
				//
				_SynchronizeState = SynchronizeState.Synchronizing;
				// The state is set to Synchronizing before draining so that a nested Enter reached
				// from inside a drained task takes the re-entry branch above and only drains,
				// instead of calling BeginSynchronize a second time on both schedulers.
				RunTasksSynchronously();

				// We're running synchronously, so we need to sync tasks as they come in
				//
				_UI.TaskQueued += OnTaskQueued;
				_Model.TaskQueued += OnTaskQueued;

				// Flag everything as running synchronously.
				//
				_SynchronizeState = SynchronizeState.Synchronized;
			}

			private void EndSynchronizedBlock()
			{
				// Disconnect from events
				//
				_UI.TaskQueued -= OnTaskQueued;
				_Model.TaskQueued -= OnTaskQueued;

				// Go back to running in parallel.
				_SynchronizeState = SynchronizeState.Normal;

				// End sync on the schedulers.
				_UI.EndSynchronize();
				_Model.EndSynchronize();
			}

			private void RunTasksSynchronously()
			{
				while (_UI.RunTasksSynchronously() || (_Model.RunTasksSynchronously())) ;
			}

			private void OnTaskQueued(object sender, EventArgs e)
			{
				// Verify that we're on the sync thread.  Otherwise, RunTasksSynchronously will fail.
				//
				if (Thread.CurrentThread != _SyncThread) {
					return;
				}

				RunTasksSynchronously();
			}

			private enum SynchronizeState
			{
				Normal,
				/// <summary>
				/// Synchronizing marks the window inside BeginSynchronizedBlock between the
				/// schedulers starting to synchronize and the queue handlers being attached.
				/// </summary>
				Synchronizing,
				Synchronized
			}

			private readonly CoordinatorBase _Coordinator;
			private readonly ISynchronizableScheduler _UI;
			private readonly ISynchronizableScheduler _Model;
			private readonly Thread _SyncThread;

			private int _SyncCount;
			private SynchronizeState _SynchronizeState = SynchronizeState.Normal;
		}

		private class SynchronizationContextSwitcher : IDisposable
		{
			public SynchronizationContextSwitcher(SynchronizationContext syncCtx)
			{
				// The previous context is saved only so it can be restored. When the target is
				// already current, nothing is set, and Dispose leaves the context alone.
				_PreviousContext = SynchronizationContext.Current;
				if (syncCtx != _PreviousContext) {
					_Switched = true;
					SynchronizationContext.SetSynchronizationContext(syncCtx);
				}
			}

			public void Dispose()
			{
				if (_Switched) {
					SynchronizationContext.SetSynchronizationContext(_PreviousContext);
				}
			}

			private SynchronizationContext _PreviousContext;
			private bool _Switched;
		}

		private class ActionWithSyncContext
		{
			public ActionWithSyncContext(Action a, SynchronizationContext syncCtx)
			{
				_Action = a;
				_SyncCtx = syncCtx;
			}

			public void Run()
			{
				using (new SynchronizationContextSwitcher(_SyncCtx)) {
					_Action();
				}
			}

			public void Continue(Task t)
			{
				using (new SynchronizationContextSwitcher(_SyncCtx)) {
					_Action();
				}
			}

			private readonly Action _Action;
			private readonly SynchronizationContext _SyncCtx;
		}

		private class ActionWithSyncContext<T>
		{
			public ActionWithSyncContext(Action<T> a, SynchronizationContext syncCtx)
			{
				_Action = a;
				_SyncCtx = syncCtx;
			}

			public void Run(T value)
			{
				using (new SynchronizationContextSwitcher(_SyncCtx)) {
					_Action(value);
				}
			}

			public T Continue(Task<T> t)
			{
				using (new SynchronizationContextSwitcher(_SyncCtx)) {
					// Runs the action for its side effect and then passes the original result on
					// unchanged, so a chained continuation still sees the antecedent's value.
					// Reading Result rethrows the antecedent's fault here, inside this task.
					_Action(t.Result);
					return t.Result;
				}
			}

			private readonly Action<T> _Action;
			private readonly SynchronizationContext _SyncCtx;
		}

		private class FuncWithSyncContext<T>
		{
			public FuncWithSyncContext(Func<T> f, SynchronizationContext syncCtx)
			{
				_Func = f;
				_SyncCtx = syncCtx;
			}

			public T Run()
			{
				using (new SynchronizationContextSwitcher(_SyncCtx)) {
					return _Func();
				}
			}

			public T Continue(Task t)
			{
				// The antecedent's outcome is ignored. The function runs whenever the continuation
				// options let this continuation run.
				using (new SynchronizationContextSwitcher(_SyncCtx)) {
					return _Func();
				}
			}

			private readonly Func<T> _Func;
			private readonly SynchronizationContext _SyncCtx;
		}

		private class FuncWithSyncContext<T0, T1>
		{
			public FuncWithSyncContext(Func<T0, T1> f, SynchronizationContext syncCtx)
			{
				_Func = f;
				_SyncCtx = syncCtx;
			}

			public T1 Run(T0 value)
			{
				using (new SynchronizationContextSwitcher(_SyncCtx)) {
					return _Func(value);
				}
			}

			public T1 Continue(Task<T0> t)
			{
				using (new SynchronizationContextSwitcher(_SyncCtx)) {
					// Reading Result rethrows the antecedent's exception, wrapped in an
					// AggregateException, when the antecedent faulted. The options passed in
					// decide whether this continuation runs at all in that case.
					return _Func(t.Result);
				}
			}

			private readonly Func<T0, T1> _Func;
			private readonly SynchronizationContext _SyncCtx;
		}
	}
}
