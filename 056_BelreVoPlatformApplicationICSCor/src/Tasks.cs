/*
 * Builds Task helpers and combinators out of TaskCompletionSource objects and continuations. Most
 * continuations use ExecuteSynchronously and TaskScheduler.Default, so follow-up work runs on the
 * thread that finished the earlier task, not on whatever scheduler the caller is using. The four
 * Then overloads share one pattern. A fault or cancellation of the first task passes straight to
 * the returned task and the callback is not called. Otherwise the callback runs, and the task it
 * returns decides the final status. A null task from the callback counts as cancellation. WhenAny
 * and WhenAll return an already completed NoOp task when there is nothing to wait for, and
 * CrashOnException and ObserveException attach continuations that react only when a task faults.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core
{
    public static class Tasks
    {
        /// <summary>
        /// An operation that does nothing!
        /// </summary>
        public static Task NoOp
        {
           get
            {
                // Each read of NoOp builds a new completion source, so every caller gets its own
                // already completed task and no instance is shared.
                var tcs = new TaskCompletionSource<object>();
                tcs.SetResult(null);
                return tcs.Task;
            }
        }

        /// <summary>
        /// Schedule an operation that does nothing!
        /// </summary>
        /// <returns></returns>
        public static Task ScheduleNoOp(TaskScheduler scheduler)
        {
            Contract.Requires(scheduler != null);

            // The task is created cold and started explicitly, so its empty body runs on the given
            // scheduler. The returned task completes only when that scheduler gets around to
            // running it.
            var t = new Task(() => { });
            t.Start(scheduler);
            return t;
        }

        /// <summary>
        /// Run the given function as a task.
        /// </summary>
        /// <param name="action"></param>
        /// <returns></returns>
        public static Task Run(Action action)
        {
            Contract.Requires(action != null);

            // TaskScheduler.Default is passed explicitly because StartNew without a scheduler uses
            // TaskScheduler.Current. Called from inside a task on a custom scheduler, the action
            // would otherwise run on that scheduler too.
            return Task.Factory.StartNew(
                action,
                CancellationToken.None,
                TaskCreationOptions.None,
                TaskScheduler.Default);
        }

        /// <summary>
        /// Return a function as a task.
        /// </summary>
        /// <param name="function"></param>
        /// <returns></returns>
        /// <remarks>
        /// This method unilaterally starts, and runs, a task. It is analogous to
        /// Sychronous operations which start and run immediately.
        /// </remarks>
        public static Task<T> Run<T>(Func<T> function)
        {
            Contract.Requires(function != null);

            // Works the same as the Action overload. The returned Task<T> carries the function's
            // return value, or its exception as a fault.
            return Task.Factory.StartNew(
                function,
                CancellationToken.None,
                TaskCreationOptions.None,
                TaskScheduler.Default);
        }

        /// <summary>
        /// Create a task that returns the provided result immediately.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="result"></param>
        /// <returns></returns>
        /// <remarks>
        /// The returned task has already completed with the provided result.
        /// </remarks>
        public static Task<T> FromResult<T>(T result)
        {
            var tcs = new TaskCompletionSource<T>();
            // On a new completion source TrySetResult always succeeds, so the task is returned in
            // the RanToCompletion state holding result.
            tcs.TrySetResult(result);
            return tcs.Task;
        }
       
        /// <summary>
        /// Adds an empty continuation marked AttachedToParent. If this is called inside a running
        /// task that allows child attachment, that task is not complete until t and this
        /// continuation finish. The continuation itself is discarded and does no work.
        /// </summary>
        public static void AttachToCurrent(this Task t)
        {
            Contract.Requires(t != null);

            // As per MSDN, the most pessimistic thing imaginable.
            // Continue on the current thread.
            t.ContinueWith(_ => { },
                CancellationToken.None,
                TaskContinuationOptions.AttachedToParent | TaskContinuationOptions.ExecuteSynchronously,
                TaskScheduler.Default);
        }

        /// <summary>
        /// Provide a Task that is signaled when any of the given tasks is signaled
        /// </summary>
        /// <param name="tasks"></param>
        /// <returns></returns>
        public static Task WhenAny(params Task[] tasks)
        {
            Contract.Requires(tasks != null);

            // ContinueWhenAny throws on an empty array, so that case returns early, as does the
            // case where some task is already done. The returned task succeeds even if the
            // finished task faulted or was canceled, and it does not say which task finished.
            if (tasks.Length == 0 || tasks.Any(t => t.IsCompleted))
            {
                return NoOp;
            }

            // The result is the continuation's own task. Its body is empty, so it runs to
            // completion as soon as the first antecedent finishes, whatever that antecedent's
            // status.
            return Task.Factory.ContinueWhenAny(
                tasks,
                _ => { },
                CancellationToken.None,
                TaskContinuationOptions.ExecuteSynchronously,
                TaskScheduler.Default);
        }

        /// <summary>
        /// Provide a Task that is signaled when all of the given tasks are signaled
        /// </summary>
        /// <param name="tasks"></param>
        /// <returns></returns>
        public static Task WhenAll(params Task[] tasks)
        {
            Contract.Requires(tasks != null);
            Contract.Requires(Contract.ForAll(tasks, t => t != null));

            // ContinueWhenAll rejects an empty array, so with no tasks a completed NoOp is
            // returned instead.
            if (tasks.Length == 0)
            {
                return NoOp;
            }

            // A separate completion source is needed because the ContinueWhenAll continuation
            // would run to completion even when antecedents fault. WhenAllHelper copies the
            // combined outcome onto this source instead.
            var tcs = new TaskCompletionSource<object>();

            // When every task is already finished, the outcome is set on the calling thread right
            // away, without registering a continuation.
            if (tasks.All(t => t.IsCompleted)) // Some implementations scan the array, share this logic.
            {
                WhenAllHelper(tasks, tcs);
            }
            else
            {
                Task.Factory.ContinueWhenAll(
                    tasks,
                    _ => WhenAllHelper(tasks, tcs),
                    CancellationToken.None,
                    TaskContinuationOptions.ExecuteSynchronously,
                    TaskScheduler.Default);
            }

            return tcs.Task;
        }

        /// <summary>
        /// Fault wins over cancellation, and cancellation wins over success. For example, with
        /// tasks in the states RanToCompletion, Canceled and Faulted, the result is faulted and
        /// carries only the faulted task's exceptions.
        /// </summary>
        private static void WhenAllHelper(Task[] tasks, TaskCompletionSource<object> tcs)
        {
            if (tasks.Any(t => t.Status == TaskStatus.Faulted))
            {
                // Each faulted task adds its flattened AggregateException as one entry. The
                // resulting task's AggregateException therefore holds AggregateExceptions, one per
                // faulted task, not the bare inner exceptions.
                var exceptions = tasks
                    .Where(t => t.Exception != null)
                    .Select(t => t.Exception.Flatten())
                    .ToArray();

                tcs.TrySetException(exceptions);
            }
            else if (tasks.Any(t => t.Status == TaskStatus.Canceled))
            {
                tcs.TrySetCanceled();
            }
            else
            {
                tcs.TrySetResult(null);
            }
        }

        /// <summary>
        /// Chain a task to another task.
        /// </summary>
        /// <param name="t"></param>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes", Justification = "Crash on anything.")]
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0", Justification = "Code Contract RequiresAlways() does this.")]
        [SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "1", Justification = "Due to Task API expectations.")]
        public static Task Then(this Task t, Func<Task> f)
        {
            Contract.Requires(t != null);
            Contract.Requires(f != null);

            // This source is the task handed back to the caller. Its status comes first from t,
            // and then, if t succeeds, from the task f returns.
            var tcs = new TaskCompletionSource<object>();
            t.ContinueWith(task =>
            {
                // InnerExceptions are passed rather than the AggregateException itself, so the
                // returned task's exception is not wrapped twice. f is never called in this
                // branch.
                if (task.IsFaulted)
                {
                    tcs.TrySetException(task.Exception.InnerExceptions);
                }
                else if (task.IsCanceled)
                {
                    tcs.TrySetCanceled();
                }
                else
                {
                    try
                    {
                        // f runs only after t has run to completion, on the thread that completed
                        // t.
                        var final = f();
                        // A null task from f has no outcome to wait for, so the chain reports it
                        // as cancellation rather than success.
                        if (final == null)
                        {
                            tcs.TrySetCanceled();
                        }
                        else
                        {
                            // This second continuation copies the status of f's task onto the
                            // returned task. On success it sets a null result because this
                            // overload has no value.
                            final.ContinueWith(_ =>
                            {
                                if (final.IsFaulted)
                                {
                                    tcs.TrySetException(final.Exception.InnerExceptions);
                                }
                                else if (final.IsCanceled)
                                {
                                    tcs.TrySetCanceled();
                                }
                                else
                                {
                                    tcs.TrySetResult(null);
                                }
                            },
                                CancellationToken.None,
                                TaskContinuationOptions.ExecuteSynchronously,
                                TaskScheduler.Default);
                        }
                    }
                    catch (Exception e)
                    {
                        // An exception thrown by f itself, before it returns a task, becomes a
                        // fault of the returned task instead of escaping the continuation.
                        tcs.TrySetException(e);
                    }
                }
            },
                CancellationToken.None,
                TaskContinuationOptions.ExecuteSynchronously,
                TaskScheduler.Default);

            return tcs.Task;
        }

        /// <summary>
        /// Chain a task that returns a result to another task.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="t"></param>
        /// <param name="f"></param>
        /// <returns></returns>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes", Justification = "Crash on anything.")]
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0", Justification = "Code Contract RequiresAlways() does this.")]
        [SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "1", Justification = "Due to Task API expectations.")]
        public static Task<T> Then<T>(this Task t, Func<Task<T>> f)
        {
            Contract.Requires(t != null);
            Contract.Requires(f != null);

            // Works like the non-generic Then, except that the value of f's task becomes the
            // chain's result.
            var tcs = new TaskCompletionSource<T>();
            t.ContinueWith(task =>
            {
                if (task.IsFaulted)
                {
                    tcs.TrySetException(task.Exception.InnerExceptions);
                }
                else if (task.IsCanceled)
                {
                    tcs.TrySetCanceled();
                }
                else
                {
                    try
                    {
                        var final = f();
                        if (final == null)
                        {
                            tcs.TrySetCanceled();
                        }
                        else
                        {
                            final.ContinueWith(_ =>
                            {
                                if (final.IsFaulted)
                                {
                                    tcs.TrySetException(final.Exception.InnerExceptions);
                                }
                                else if (final.IsCanceled)
                                {
                                    tcs.TrySetCanceled();
                                }
                                else
                                {
                                    // Reading Result here does not block, because this branch runs
                                    // only when final has neither faulted nor been canceled.
                                    tcs.TrySetResult(final.Result);
                                }
                            },
                                CancellationToken.None,
                                TaskContinuationOptions.ExecuteSynchronously,
                                TaskScheduler.Default);
                        }
                    }
                    catch (Exception e)
                    {
                        tcs.TrySetException(e);
                    }
                }
            },
                CancellationToken.None,
                TaskContinuationOptions.ExecuteSynchronously,
                TaskScheduler.Default);

            return tcs.Task;
        }

        /// <summary>
        /// Chain a task that returns a result to another task.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <typeparam name="U"></typeparam>
        /// <param name="t"></param>
        /// <param name="f"></param>
        /// <returns></returns>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes", Justification = "Crash on anything.")]
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0", Justification = "Code Contract RequiresAlways() does this.")]
        public static Task<TNext> Then<T, TNext>(this Task<T> t, Func<T, Task<TNext>> f)
        {
            Contract.Requires(t != null);
            Contract.Requires(f != null);

            // The value of t is fed into f, and the value of f's task becomes the chain's result.
            // For example, if t yields 3 and f returns a task yielding "3", the returned task
            // yields "3".
            var tcs = new TaskCompletionSource<TNext>();
            t.ContinueWith(task =>
            {
                if (task.IsFaulted)
                {
                    tcs.TrySetException(task.Exception.InnerExceptions);
                }
                else if (task.IsCanceled)
                {
                    tcs.TrySetCanceled();
                }
                else
                {
                    try
                    {
                        // t and task are the same object, and this branch runs only when it ran to
                        // completion, so Result returns at once.
                        var final = f(t.Result);
                        if (final == null)
                        {
                            tcs.TrySetCanceled();
                        }
                        else
                        {
                            final.ContinueWith(_ =>
                            {
                                if (final.IsFaulted)
                                {
                                    tcs.TrySetException(final.Exception.InnerExceptions);
                                }
                                else if (final.IsCanceled)
                                {
                                    tcs.TrySetCanceled();
                                }
                                else
                                {
                                    tcs.TrySetResult(final.Result);
                                }
                            },
                                CancellationToken.None,
                                TaskContinuationOptions.ExecuteSynchronously,
                                TaskScheduler.Default);
                        }
                    }
                    catch (Exception e)
                    {
                        tcs.TrySetException(e);
                    }
                }
            },
                CancellationToken.None,
                TaskContinuationOptions.ExecuteSynchronously,
                TaskScheduler.Default);

            return tcs.Task;
        }

        /// <summary>
        /// Chain a task that returns a result to another task.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="t"></param>
        /// <param name="f"></param>
        /// <returns></returns>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes", Justification = "Crash on anything.")]
        [SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId = "0", Justification = "Code Contract RequiresAlways() does this.")]
        public static Task<T> Then<T>(this Task<T> t, Func<T, Task> f)
        {
            Contract.Requires(t != null);
            Contract.Requires(f != null);

            // This overload passes t's value through. f's task only controls when the chain
            // completes and whether it faults or cancels. For example, if t yields 5 and f's task
            // succeeds, the returned task yields 5.
            var tcs = new TaskCompletionSource<T>();
            t.ContinueWith(task =>
            {
                if (task.IsFaulted)
                {
                    tcs.TrySetException(task.Exception.InnerExceptions);
                }
                else if (task.IsCanceled)
                {
                    tcs.TrySetCanceled();
                }
                else
                {
                    try
                    {
                        var final = f(t.Result);
                        if (final == null)
                        {
                            tcs.TrySetCanceled();
                        }
                        else
                        {
                            final.ContinueWith(_ =>
                            {
                                if (final.IsFaulted)
                                {
                                    tcs.TrySetException(final.Exception.InnerExceptions);
                                }
                                else if (final.IsCanceled)
                                {
                                    tcs.TrySetCanceled();
                                }
                                else
                                {
                                    // The chain's result is the first task's value, t.Result,
                                    // because f's task has no value of its own.
                                    tcs.TrySetResult(t.Result);
                                }
                            },
                                CancellationToken.None,
                                TaskContinuationOptions.ExecuteSynchronously,
                                TaskScheduler.Default);
                        }
                    }
                    catch (Exception e)
                    {
                        tcs.TrySetException(e);
                    }
                }
            },
                CancellationToken.None,
                TaskContinuationOptions.ExecuteSynchronously,
                TaskScheduler.Default);

            return tcs.Task;
        }

        /// <summary>
        /// Create a task that will complete after the specified delay.
        /// </summary>
        /// <param name="milliseconds">The number of milliseconds to wait before
        /// completing the returned task, or -1 to wait indefinitely.</param>
        /// <returns></returns>
        public static Task Delay(int milliseconds)
        {
            // The timer fires once after the given delay, because a period of -1 turns off
            // repeating, so SetResult runs at most once. A delay of -1 means the timer never fires
            // and the task stays pending. Other negative values make Change throw
            // ArgumentOutOfRangeException.
            var tcs = new TaskCompletionSource<object>();
            // ReSharper disable once ObjectCreationAsStatement
            new Timer(_ => tcs.SetResult(null)).Change(milliseconds, -1);
            return tcs.Task;
        }

        /// <summary>
        /// Run a task when another task faults, crashing on an exception.
        /// </summary>
        /// <param name="t"></param>
        [SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes", Justification = "Crash on anything.")]
        [SuppressMessage("Microsoft.Usage", "CA1801:ReviewUnusedParameters", MessageId = "1", Justification = "Due to Task API expectations.")]
        [ExcludeFromCodeCoverage]
        public static void CrashOnException(this Task t)
        {
            Contract.Requires(t != null);

            // Excluding RanToCompletion and Canceled leaves only Faulted, so Throw runs only for a
            // failed task. No scheduler is given here, so the continuation is queued on
            // TaskScheduler.Current.
            t.ContinueWith(Throw,
                           TaskContinuationOptions.NotOnRanToCompletion | 
                           TaskContinuationOptions.NotOnCanceled | 
                           TaskContinuationOptions.ExecuteSynchronously);
        }

        [ExcludeFromCodeCoverage]
        private static void Throw(Task t)
        {
            // t.Exception is not null here, because this method is reached only through the
            // fault-only continuation. The flattened exception is handed to
            // ExceptionExtentions.CrashOnNewThread.
            ExceptionExtentions.CrashOnNewThread(t.Exception.Flatten());
        }

        /// <summary>
        /// Observe the result of the task, swallowing any exception that might have been captured as long as the task is alive.
        /// </summary>
        /// <param name="this">The source task with which to swallow exceptions.</param>
        [ExcludeFromCodeCoverage]
        public static void ObserveException(this Task @this)
        {
            Contract.Requires(@this != null);

            // Reading t.Exception marks the fault as observed, so it is not raised later as an
            // unobserved task exception. GC.KeepAlive only makes use of the value that was read.
            // When @this does not fault, the OnlyOnFaulted continuation is canceled and nothing
            // happens.
            @this.ContinueWith(t => GC.KeepAlive(t.Exception),
                CancellationToken.None,
                TaskContinuationOptions.OnlyOnFaulted | TaskContinuationOptions.ExecuteSynchronously,
                TaskScheduler.Default);
        }
    }
}
