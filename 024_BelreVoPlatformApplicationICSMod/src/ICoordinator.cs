/*
 * Declares the threading contracts for the chart model. A coordinator owns separate model and UI
 * task schedulers, checks or verifies which one the caller is on, and schedules work or
 * continuations onto either. It also opens disposable scopes for reentrancy and synchronization
 * and runs named operations with behavior flags. An operation manager offers begun and completed
 * events and per-behavior callbacks. Two scheduler interfaces expose reentrancy counting and a
 * begin, run and end synchronization sequence.
 */
using System;
using System.Threading.Tasks;

namespace BelreVo.Platform.Application.ICS.Model
{
    public interface ICoordinator
    {
        event EventHandler<TaskFailedEventArgs> TaskFailed;

        TaskScheduler ModelScheduler { get; }
        TaskScheduler UIScheduler { get; }

        /// <summary>
        /// The Check methods return a bool and the Verify methods return nothing, so a caller that
        /// needs a yes or no answer must use Check.
        /// </summary>
        bool CheckModelAccess();
        bool CheckUIAccess();
        void VerifyModelAccess();
        void VerifyUIAccess();

        /// <summary>
        /// Creation options default to None, so a caller that passes nothing gets a plain scheduled
        /// task.
        /// </summary>
        Task ScheduleOnModel(Action a, TaskCreationOptions options = TaskCreationOptions.None);
        Task<T> ScheduleOnModel<T>(Func<T> f, TaskCreationOptions options = TaskCreationOptions.None);
        Task ScheduleOnUI(Action a, TaskCreationOptions options = TaskCreationOptions.None);
        Task<T> ScheduleOnUI<T>(Func<T> f, TaskCreationOptions options = TaskCreationOptions.None);

        /// <summary>
        /// Continuations default to OnlyOnRanToCompletion. Unless another option is passed, the
        /// action does not run when the antecedent faults or is cancelled, and under the TPL the
        /// continuation task is then itself cancelled.
        /// </summary>
        Task ContinueOnModel(Task t, Action a, TaskContinuationOptions options = TaskContinuationOptions.OnlyOnRanToCompletion);
        Task<T> ContinueOnModel<T>(Task<T> t, Action<T> a, TaskContinuationOptions options = TaskContinuationOptions.OnlyOnRanToCompletion);
        /// <summary>
        /// This overload produces a value after a non-generic task, while the two-type overload
        /// passes the antecedent's result into the function.
        /// </summary>
        Task<T> ContinueOnModel<T>(Task t, Func<T> f, TaskContinuationOptions options = TaskContinuationOptions.OnlyOnRanToCompletion);
        Task<T> ContinueOnModel<TOriginal, T>(Task<TOriginal> t, Func<TOriginal, T> f, TaskContinuationOptions options = TaskContinuationOptions.OnlyOnRanToCompletion);

        Task ContinueOnUI(Task t, Action a, TaskContinuationOptions options = TaskContinuationOptions.OnlyOnRanToCompletion);
        Task<T> ContinueOnUI<T>(Task<T> t, Action<T> a, TaskContinuationOptions options = TaskContinuationOptions.OnlyOnRanToCompletion);
        Task<T> ContinueOnUI<T>(Task t, Func<T> f, TaskContinuationOptions options = TaskContinuationOptions.OnlyOnRanToCompletion);
        Task<T> ContinueOnUI<TOriginal, T>(Task<TOriginal> t, Func<TOriginal, T> f, TaskContinuationOptions options = TaskContinuationOptions.OnlyOnRanToCompletion);

        /// <summary>
        /// Each scope is returned as an IDisposable, which suits a using block around the reentrant
        /// or synchronized work.
        /// </summary>
        IDisposable AllowUIReentrancy();
        IDisposable AllowModelReentrancy();
        IDisposable Synchronize();

        /// <summary>
        /// Takes OperationBehavior flags and an operation name, such as the constants in
        /// Operations.
        /// </summary>
        Task ScheduleOperation(Action a, OperationBehavior behavior, string operationName);
        Task<T> ScheduleOperation<T>(Func<T> f, OperationBehavior behavior, string operationName);

        void StartOnUI(Task t);
        void StartOnModel(Task t);
    }

    public interface IOperationManager
    {
        event EventHandler<OperationBehaviorEventArgs> BehaviorBegun;
        event EventHandler<OperationBehaviorEventArgs> BehaviorCompleted;

        void AddBehaviorCallbacks(OperationBehavior behavior, Action onBehaviorBegun, Action onBehaviorCompleted);
        void RemoveBehaviorCallbacks(OperationBehavior behavior, Action onBegin, Action onEnd);
        void AddBehaviorBegunCallback(OperationBehavior behavior, Action onBehaviorBegun);
        void RemoveBehaviorBegunCallback(OperationBehavior behavior, Action toRemove);
        void AddBehaviorDoneCallback(OperationBehavior behavior, Action onBehaviorDone);
        void RemoveBehaviorDoneCallback(OperationBehavior behavior, Action toRemove);
    }

    /// <summary>
    /// Reentrancy is changed by two separate calls rather than a returned scope.
    /// </summary>
    public interface IReentrantScheduler
    {
        void IncreaseReentrancy();
        void DecreaseReentrancy();
    }

    /// <summary>
    /// TaskQueued is a plain EventHandler, and CurrentTask exposes the task the scheduler reports
    /// as current.
    /// </summary>
    public interface ISynchronizableScheduler
    {
        Task CurrentTask { get; }
        event EventHandler TaskQueued;
        void BeginSynchronize();
        bool RunTasksSynchronously();
        void EndSynchronize();
    }
}
