/*
 * Mirrors a model-side object on the UI thread by building properties whose values are read or
 * changed on the model thread and applied on the UI thread. When a bound or transformed property's
 * source belongs to a ModelObject, the creation overrides swap in nested property types that use
 * the coordinator's model and UI schedulers; other sources fall back to the base implementations.
 * Initial values are read on the model scheduler and then written on the UI scheduler. Later
 * source events arrive on the model thread and are queued onto the UI thread. Transformed
 * properties chain each queued change behind the previous one so changes are applied in the order
 * they were raised.
 */
using System;
using System.Collections;
using System.Linq;
using System.Threading.Tasks;
using log4net;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    using System.ComponentModel;
    using System.Diagnostics.Contracts;

    using BelreVo.Platform.Application.ICS.Core;

    /// <summary>
    /// <see cref="ObservableObject"/> that mirrors a <see cref="ModelObject"/> on the UI thread
    /// </summary>
    public abstract class ModelProxy : ObservableObject
    {
        #region Private instance data

        /// <summary>
        /// Fixed at construction after the null checks; the nested property classes reach the
        /// coordinator through the owning proxy, so all of them share one coordinator.
        /// </summary>
        private readonly ModelObject _Model;
        private readonly ICoordinator _Coordinator;
        private readonly IProxyFactory _ProxyFactory;
        /// <summary>
        /// Captured from the constructing thread, which the constructor has already checked is the
        /// UI thread.
        /// </summary>
        private readonly System.Windows.Threading.Dispatcher _Dispatcher;

        #endregion

        #region Private static data

        private static readonly ILog Log = LogManager.GetLogger(typeof(ModelProxy));

        #endregion

        #region Computed property implementation

        /// <summary>
        /// Computed property whose recomputation is moved onto the UI thread when a dependency
        /// changes on another thread.
        /// </summary>
        private class ModelComputedProperty<T> : ComputedProperty<T>
        {
            private ModelProxy Owner => (ModelProxy)base.Owner;

            private ICoordinator Coordinator => Owner.Coordinator;

            public ModelComputedProperty(string name, ModelProxy owner, Func<T> compute, Func<T, T, bool> equalityComparer)
                : base(name, owner, compute, equalityComparer)
            {
            }

            /// <summary>
            /// Runs the recomputation directly if already on the UI thread; otherwise it queues it,
            /// so the compute delegate always runs on the UI thread.
            /// </summary>
            protected override void Recompute(Func<T> compute)
            {
                if (Coordinator.CheckUIAccess())
                {
                    base.Recompute(compute);
                }
                else
                {
                    // Queued as a task attached to whatever task is running now, so a parent task
                    // on the model thread does not complete until this recomputation has run.
                    Owner.ScheduleOnUIAttached(() => base.Recompute(compute));
                }
            }
        }

        #endregion

        #region Transforming property implementation

        /// <summary>
        /// Property whose value is a transform of a model-owned source; each change is chained
        /// behind the previous one so updates land in order.
        /// </summary>
        private class ModelTransformedProperty<TSource, T> : TransformedProperty<TSource, T>
        {
            /// <summary>
            /// Latest pending modification, starting with the initial transfer; each source change
            /// is queued behind it and then replaces it.
            /// </summary>
            private Task _CurrentModifyTask;

            private ModelProxy Owner => (ModelProxy)base.Owner;

            private ICoordinator Coordinator => Owner.Coordinator;

            public ModelTransformedProperty(string name, ModelProxy owner, Func<T, T, bool> equalityComparer, ObservablePropertyBase<TSource> source, Func<TSource, T> transform)
                : base(name, owner, equalityComparer, source, transform)
            {
            }

            /// <inheritdoc />
            protected override Task<T> TransferInitialValueAsync()
            {
                // The source value is read on the model scheduler, because the source belongs to a
                // ModelObject.
                Task<TSource> source = Coordinator.ScheduleOnModel(
                    () => GetSourceValue(),
                    TaskCreationOptions.None);

                // The transform and SetValue run on the UI thread; OnlyOnRanToCompletion ties this
                // step to a successful model read.
                Task<T> result = Coordinator.ContinueOnUI(
                    source,
                    v =>
                    {
                        SetValue(Transform(v));
                        return Value;
                    },
                    TaskContinuationOptions.OnlyOnRanToCompletion);

                // Stored so that a source change arriving before the initial transfer finishes is
                // applied after it rather than being overwritten by it.
                _CurrentModifyTask = result;
                return result;
            }

            /// <inheritdoc />
            protected override void OnSourceChanged(ValueChangedEventArgs<TSource> e)
            {
                // Source change events are expected on the model thread; the value is captured
                // here and the transform itself runs later on the UI thread.
                Coordinator.VerifyModelAccess();

                // Copied to a local so the queued lambda holds only the new value, not the event
                // args.
                var srcValue = e.NewValue;
                // Chains onto the previous task; e.g. if changes A then B arrive while the initial
                // transfer is pending, the value ends up as Transform(B) and not as the initial
                // value.
                _CurrentModifyTask = Owner.InitializeAndExecuteAsync(
                    _CurrentModifyTask,
                    () => Transform(srcValue),
                    v => SetValue(v));
            }
        }

        #endregion

        #region Bound property implementation

        /// <summary>
        /// Property that copies a model-owned source value unchanged onto the UI thread.
        /// </summary>
        private class ModelBoundProperty<T> : BoundProperty<T>
        {
            private ModelProxy Owner => (ModelProxy)base.Owner;

            private ICoordinator Coordinator => Owner.Coordinator;

            public ModelBoundProperty(string name, ModelProxy owner, Func<T, T, bool> equalityComparer, ObservablePropertyBase<T> source)
                : base(name, owner, equalityComparer, source)
            {
            }

            /// <inheritdoc />
            protected override Task<T> TransferInitialValueAsync()
            {
                // Created cold and started through the coordinator so the source read runs on the
                // model thread.
                Task<T> source = new Task<T>(GetSourceValue);
                Coordinator.StartOnModel(source);

                // SetValue runs on the UI thread, and only if the model read completed
                // successfully.
                return Coordinator.ContinueOnUI(
                    source,
                    SetValue,
                    TaskContinuationOptions.OnlyOnRanToCompletion);
            }

            /// <inheritdoc />
            protected override void OnSourceChanged(ValueChangedEventArgs<T> e)
            {
                Coordinator.VerifyModelAccess();

                // Unlike the transformed variants, no chaining is used here: each change is just
                // queued onto the UI scheduler in arrival order.
                T value = e.NewValue;
                Owner.ScheduleOnUIAttached(() => SetValue(value));
            }
        }

        #endregion

        #region ModelProxy

        /// <summary>
        /// Initializes the <see cref="ModelProxy"/>
        /// </summary>
        /// <remarks>
        /// Must be called on UI thread.
        /// </remarks>
        /// <exception cref="ArgumentNullException">Any param is null</exception>
        public ModelProxy(ModelObject model, ICoordinator coordinator, IProxyFactory proxyFactory)
        {
            // All three dependencies are required; a null one fails fast before any state is set.
            if (model == null) throw new ArgumentNullException(nameof(model));
            if (coordinator == null) throw new ArgumentNullException(nameof(coordinator));
            if (proxyFactory == null) throw new ArgumentNullException(nameof(proxyFactory));

            // Must come before the dispatcher is captured, since CurrentDispatcher returns the
            // dispatcher of the calling thread.
            coordinator.VerifyUIAccess();

            _Model = model;
            _Coordinator = coordinator;
            _ProxyFactory = proxyFactory;
            _Dispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher;
        }

        /// <summary>
        /// Gets the <see cref="ModelObject"/> instance that created this proxy
        /// </summary>
        internal ModelObject Model => _Model;

        /// <summary>
        /// Coordinator
        /// </summary>
        protected ICoordinator Coordinator => _Coordinator;

        /// <summary>
        /// Proxy factory
        /// </summary>
        protected IProxyFactory ProxyFactory => _ProxyFactory;

        #endregion

        #region Property creation implementation

        /// <inheritdoc />
        [EditorBrowsable(EditorBrowsableState.Never)]
        protected override ComputedProperty<T> ComputePropertyCore<T>(string name, Func<T> compute, Func<T, T, bool> equalityComparer)
        {
            // Plain computed properties always get the model-aware subclass, whatever their
            // dependencies are.
            Contract.Requires(name != null);
            Contract.Requires(compute != null);
            Contract.Requires(equalityComparer != null);

            ComputedProperty<T> retval = new ModelComputedProperty<T>(name, this, compute, equalityComparer);

            return retval;
        }

        /// <inheritdoc />
        [EditorBrowsable(EditorBrowsableState.Never)]
        protected override BoundProperty<T> BindPropertyCore<T>(string name, ObservablePropertyBase<T> sourceProp, Func<T, T, bool> equalityComparer)
        {
            Contract.Requires(name != null);
            Contract.Requires(sourceProp != null);
            Contract.Requires(equalityComparer != null);

            BoundProperty<T> retval;
            // Only sources owned by a ModelObject need cross-thread marshalling; sources owned by
            // other observables go to the base binding.
            if (sourceProp.Owner is ModelObject)
            {
                retval = new ModelBoundProperty<T>(name, this, equalityComparer, sourceProp);
            }
            else
            {
                // Non-model sources fall back to the base implementation with no model-thread
                // scheduling.
                retval = base.BindPropertyCore(name, sourceProp, equalityComparer);
            }

            return retval;
        }

        /// <inheritdoc />
        [EditorBrowsable(EditorBrowsableState.Never)]
        protected override TransformedProperty<TSource, T> TransformPropertyCore<TSource, T>(string name, ObservablePropertyBase<TSource> sourceProp, Func<TSource, T> transform, Func<T, T, bool> equalityComparer)
        {
            Contract.Requires(name != null);
            Contract.Requires(sourceProp != null);
            Contract.Requires(transform != null);
            Contract.Requires(equalityComparer != null);

            TransformedProperty<TSource, T> retval;
            if (sourceProp.Owner is ModelObject)
            {
                retval = new ModelTransformedProperty<TSource, T>(name, this, equalityComparer, sourceProp, transform);
            }
            else
            {
                retval = base.TransformPropertyCore(name, sourceProp, transform, equalityComparer);
            }

            return retval;
        }

        /// <inheritdoc />
        [EditorBrowsable(EditorBrowsableState.Never)]
        protected override BoundCollectionProperty<T> BindCollectionCore<T>(string name, ObservableCollectionPropertyBase<T> sourceProp)
        {
            Contract.Requires(name != null);
            Contract.Requires(sourceProp != null);

            BoundCollectionProperty<T> retval;
            if (sourceProp.Owner is ModelObject)
            {
                retval = new ModelBoundCollectionProperty<T>(name, this, sourceProp);
            }
            else
            {
                retval = base.BindCollectionCore(name, sourceProp);
            }

            return retval;
        }

        /// <inheritdoc />
        [EditorBrowsable(EditorBrowsableState.Never)]
        protected override TransformedCollectionProperty<TSource, T> TransformCollectionCore<TSource, T>(string name, ObservableCollectionPropertyBase<TSource> sourceProp, Func<TSource, T> transform)
        {
            Contract.Requires(name != null);
            Contract.Requires(sourceProp != null);
            Contract.Requires(transform != null);

            TransformedCollectionProperty<TSource, T> retval;
            if (sourceProp.Owner is ModelObject)
            {
                retval = new ModelTransformedCollectionProperty<TSource, T>(name, this, sourceProp, transform);
            }
            else
            {
                retval = base.TransformCollectionCore(name, sourceProp, transform);
            }

            return retval;
        }

        #endregion

        #region Transforming collection property implementation

        /// <summary>
        /// Collection whose items are transforms of a model-owned source collection; inserts,
        /// removals, replacements and resets are chained so they are applied in source order.
        /// </summary>
        private class ModelTransformedCollectionProperty<TSource, T> : TransformedCollectionProperty<TSource, T>
        {
            /// <summary>
            /// Tail of the modification chain; each collection event queues behind it and replaces
            /// it.
            /// </summary>
            private Task _CurrentModifyTask;

            private ModelProxy Owner => (ModelProxy)base.Owner;

            private ICoordinator Coordinator => Owner.Coordinator;

            public ModelTransformedCollectionProperty(string name, ModelProxy owner, ObservableCollectionPropertyBase<TSource> source, Func<TSource, T> transform)
                : base(name, owner, source, transform)
            {
            }

            /// <inheritdoc />
            protected override Task<T[]> TransferInitialValueAsync()
            {
                // Created cold so the UI continuation and _CurrentModifyTask are set up before it
                // runs on the model scheduler.
                Task<TSource[]> source = new Task<TSource[]>(
                    () =>
                    {
                        // Snapshot and listener attachment happen in one model-thread step, so no
                        // source change can fall between the snapshot and the first event.
                        var retval = Source.Value.ToArray();
                        AttachSourceListener();

                        return retval;
                    });

                // Resets the UI collection to the transformed snapshot and returns a copy of the
                // resulting items.
                Task<T[]> result = Coordinator.ContinueOnUI(
                    source,
                    v =>
                    {
                        Reset(TransformRange(v));
                        return Value.ToArray();
                    },
                    TaskContinuationOptions.OnlyOnRanToCompletion);

                // Assigned before the source task starts; events raised once the listener is
                // attached therefore always chain behind the initial reset.
                _CurrentModifyTask = result;
                // Started last, after the continuation and the chain tail are in place.
                source.Start(Coordinator.ModelScheduler);
                return result;
            }

            /// <inheritdoc />
            protected override void OnSourceItemAdded(int index, TSource item)
            {
                Coordinator.VerifyModelAccess();

                _CurrentModifyTask = Owner.InitializeAndExecuteAsync(
                    _CurrentModifyTask,
                    () => TransformElement(item),
                    v => Insert(index, v));
            }

            /// <inheritdoc />
            protected override void OnSourceItemRemoved(int index, TSource removed)
            {
                Coordinator.VerifyModelAccess();

                // Nothing needs computing for a removal; the index is passed only to reuse the
                // chaining helper, and RemoveAt uses the captured index.
                _CurrentModifyTask = Owner.InitializeAndExecuteAsync(
                    _CurrentModifyTask,
                    () => index,
                    v => RemoveAt(index));
            }

            /// <inheritdoc />
            protected override void OnSourceItemReplaced(int index, TSource oldItem, TSource newItem)
            {
                Coordinator.VerifyModelAccess();

                _CurrentModifyTask = Owner.InitializeAndExecuteAsync(
                    _CurrentModifyTask,
                    () => TransformElement(newItem),
                    v => Replace(index, v));
            }

            /// <inheritdoc />
            protected override void OnSourceReset(System.Collections.Generic.IEnumerable<TSource> values)
            {
                Coordinator.VerifyModelAccess();

                // Copied on the model thread because the enumerable may change or be lazy by the
                // time the UI step runs.
                var valuesCopy = values.ToArray();

                _CurrentModifyTask = Owner.InitializeAndExecuteAsync(_CurrentModifyTask,
                    () => TransformRange(valuesCopy).ToArray(),
                    v => Reset(v));
            }
        }

        #endregion

        #region Bound collection property implementation

        /// <summary>
        /// Collection that mirrors a model-owned source collection item for item, with no transform
        /// and no chaining between events.
        /// </summary>
        private class ModelBoundCollectionProperty<T> : BoundCollectionProperty<T>
        {
            private ModelProxy Owner => (ModelProxy)base.Owner;

            private ICoordinator Coordinator => Owner.Coordinator;

            public ModelBoundCollectionProperty(string name, ModelProxy owner, ObservableCollectionPropertyBase<T> source)
                : base(name, owner, source)
            {
            }

            /// <inheritdoc />
            protected override Task<T[]> TransferInitialValueAsync()
            {
                // Like the transformed variant, the snapshot and listener attachment run together
                // on the model thread so no change is missed or duplicated.
                Task<T[]> source = new Task<T[]>(() =>
                {
                    var retval = Source.Value.ToArray();
                    AttachSourceListener();

                    return retval;
                });
                // The cold task is passed to Tasks.CrashOnException before it is started on the
                // model scheduler.
                Tasks.CrashOnException(source);

                Task<T[]> result = Coordinator.ContinueOnUI(
                    source,
                    srcValues =>
                    {
                        Reset(srcValues);
                        return srcValues;
                    },
                    TaskContinuationOptions.OnlyOnRanToCompletion);

                // Started after the UI continuation is registered.
                source.Start(Coordinator.ModelScheduler);
                return result;
            }

            /// <inheritdoc />
            protected override void OnSourceItemAdded(int index, T item)
            {
                Coordinator.VerifyModelAccess();
                // Index and item are captured now; the insert runs later on the UI thread, in the
                // order of the queued tasks.
                Owner.ScheduleOnUIAttached(() => Insert(index, item));
            }

            /// <inheritdoc />
            protected override void OnSourceItemRemoved(int index, T removed)
            {
                Coordinator.VerifyModelAccess();
                Owner.ScheduleOnUIAttached(() => RemoveAt(index));
            }

            /// <inheritdoc />
            protected override void OnSourceItemReplaced(int index, T oldItem, T newItem)
            {
                Coordinator.VerifyModelAccess();
                Owner.ScheduleOnUIAttached(() => Replace(index, newItem));
            }

            /// <inheritdoc />
            protected override void OnSourceReset(System.Collections.Generic.IEnumerable<T> values)
            {
                Coordinator.VerifyModelAccess();

                // Materialized on the model thread so the queued reset does not enumerate a source
                // that may have changed.
                var valuesCopy = values.ToArray();
                Owner.ScheduleOnUIAttached(() =>
                {
                    Reset(valuesCopy);
                });
            }
        }

        #endregion

        #region Task extensions

        /// <summary>
        /// Queues an action on the UI scheduler as an attached child, so a parent task already
        /// running does not complete until the action has run. The task is passed to
        /// Tasks.CrashOnException before it starts.
        /// </summary>
        private Task ScheduleOnUIAttached(Action a)
        {
            Task retval = new Task(a, TaskCreationOptions.AttachedToParent);
            Tasks.CrashOnException(retval);
            retval.Start(Coordinator.UIScheduler);

            return retval;
        }

        /// <summary>
        /// Single-value form: wraps the value in a one-element array so the array overload can wait
        /// for it to initialize before the modification.
        /// </summary>
        private Task InitializeAndExecuteAsync<T>(Task antecedent, Func<T> getValue, Action<T> modify)
        {
            return InitializeAndExecuteAsync<T>(antecedent, () => new[] { getValue() }, t => modify(t[0]));
        }

        /// <summary>
        /// Computes the value on the UI thread, waits for any ObservableObject items in it to
        /// initialize, then applies the modification after the antecedent task. The returned task
        /// is the attached UI task, so it completes only after its attached continuations, and the
        /// next caller's antecedent covers the whole modification.
        /// </summary>
        private Task InitializeAndExecuteAsync<T>(Task antecedent, Func<T[]> getValue, Action<T[]> modify)
        {
            return ScheduleOnUIAttached(() =>
            {
                // The getter runs on the UI thread here, not on the model thread where the event
                // was raised.
                T[] value = getValue();

                Action doModify = () =>
                {
                    // The antecedent is checked only when the modification is about to run, so one
                    // that finished during initialization does not cause an extra delay.
                    if (antecedent == null || antecedent.IsCompleted)
                    {
                        modify(value);
                    }
                    else
                    {
                        // Registered without OnlyOnRanToCompletion, so the modification still runs
                        // after a faulted or canceled antecedent.
                        antecedent.ContinueWith(
                            _ => modify(value),
                            System.Threading.CancellationToken.None,
                            TaskContinuationOptions.AttachedToParent | TaskContinuationOptions.ExecuteSynchronously,
                            Coordinator.UIScheduler);
                    }
                };

                // Items that are ObservableObjects must finish EnsureInitializedAsync before they
                // are inserted or set, so the UI never gets one that is only partly set up.
                var observables = value.OfType<ObservableObject>();
                if (observables.Any())
                {
                    // Waits for every observable item, then runs doModify on the UI scheduler as
                    // an attached child of the current UI task.
                    Tasks.WhenAll(observables.Select(o => o.EnsureInitializedAsync()).ToArray())
                        .ContinueWith(
                            _ => doModify(),
                            System.Threading.CancellationToken.None,
                            TaskContinuationOptions.AttachedToParent | TaskContinuationOptions.ExecuteSynchronously,
                            Coordinator.UIScheduler);
                }
                else
                {
                    doModify();
                }
            });
        }

        /// <summary>
        /// Queues a function on the model thread and returns its task, so callers can await the
        /// result.
        /// </summary>
        protected Task<T> NonChartDirtyActionOnModelThread<T>(Func<T> actionToExecute)
        {
            Task<T> task = Coordinator.ScheduleOnModel(actionToExecute, TaskCreationOptions.None);
            return task;
        }

        protected Task NonChartDirtyActionOnModelThread(Action actionToExecute)
        {
            Task task = Coordinator.ScheduleOnModel(actionToExecute, TaskCreationOptions.None);
            return task;
        }

        /// <summary>
        /// Passes the action, its behavior and its name straight to the coordinator's operation
        /// scheduling.
        /// </summary>
        protected Task NonChartDirtyActionOnOperation(Action actionToExecute, OperationBehavior behavior, string operName)
        {
            return Coordinator.ScheduleOperation(actionToExecute, behavior, operName);
        }

        #endregion
    }
}
