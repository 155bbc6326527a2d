using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// The operation behavior event arguments
    /// </summary>
    public class OperationBehaviorEventArgs : EventArgs
    {
        #region Properties

        private readonly OperationBehavior _behavior;
        /// <summary>Gets the behavior.</summary>
        /// <value>The behavior.</value>
        public OperationBehavior Behavior
        {
            get
            {
                return _behavior;
            }
        }

        #endregion

        #region Constructors

        /// <summary>Initializes a new instance of the <see cref="OperationBehaviorEventArgs"/> class.</summary>
        /// <param name="behavior">The behavior.</param>
        public OperationBehaviorEventArgs(OperationBehavior behavior)
        {
            _behavior = behavior;
        }

        #endregion Constructors
    }

    /// <summary>
    /// The operation manager
    /// </summary>
    public class OperationManager : IOperationManager
    {
        #region Events

        private readonly WeakAwareEvent<OperationBehaviorEventArgs> _begunEvt = new WeakAwareEvent<OperationBehaviorEventArgs>();
        /// <summary>
        /// Occurs when behavior begun.
        /// </summary>
        public event EventHandler<OperationBehaviorEventArgs> BehaviorBegun
        {
            add { _begunEvt.Add(value); }

            remove { _begunEvt.Remove(value); }
        }

        private readonly WeakAwareEvent<OperationBehaviorEventArgs> _completedEvt = new WeakAwareEvent<OperationBehaviorEventArgs>();
        /// <summary>
        /// Occurs when behavior completed.
        /// </summary>
        public event EventHandler<OperationBehaviorEventArgs> BehaviorCompleted
        {
            add { _completedEvt.Add(value); }

            remove { _completedEvt.Remove(value); }
        }

        #endregion Events


        #region Members

        private readonly ICoordinator _coord;
        /// <summary>
        /// Holds one entry per behavior key; entries are created on first use and never removed, so
        /// the Remove methods throw KeyNotFoundException only for a behavior that never had a
        /// callback added.
        /// </summary>
        private readonly IDictionary<OperationBehavior, BehaviorManager> _behaviorMangers = new Dictionary<OperationBehavior, BehaviorManager>();

        #endregion

        #region Constructors

        /// <summary>Initializes a new instance of the <see cref="OperationManager"/> class.</summary>
        /// <param name="coord">The coordinator.</param>
        /// <exception cref="System.ArgumentNullException">Thrown if coordinator is null</exception>
        internal OperationManager(ICoordinator coord)
        {
            if (coord == null)
            {
                throw new ArgumentNullException("coord");
            }
            _coord = coord;

            // Gives every enum value a manager from the start, forwarding its begin and done
            // notices to the two public events. One args object is made per behavior and reused
            // for every raise.
            foreach (OperationBehavior behavior in Enum.GetValues(typeof(OperationBehavior)))
            {
                var eventArgs = new OperationBehaviorEventArgs(behavior);

                // Added as a pair, so a subscriber that joins mid-behavior still sees done only
                // after it has seen begin.
                AddBehaviorCallbacks(behavior,
                    () => _begunEvt.Invoke(this, eventArgs),
                    () => _completedEvt.Invoke(this, eventArgs));
            }
        }

        #endregion

        #region Methods

        /// <summary>Adds the behavior callbacks.</summary>
        /// <param name="behavior">The behavior.</param>
        /// <param name="onBehaviorBegun">The on behavior begun.</param>
        /// <param name="onBehaviorCompleted">The on behavior done.</param>
        public void AddBehaviorCallbacks(OperationBehavior behavior, Action onBehaviorBegun, Action onBehaviorCompleted)
        {
            // Lazily creates the manager, so adding callbacks needs no setup for a behavior.
            if (!_behaviorMangers.ContainsKey(behavior))
            {
                _behaviorMangers.Add(behavior, new BehaviorManager(_coord));
            }

            _behaviorMangers[behavior].AddBehaviorListenerPair(onBehaviorBegun, onBehaviorCompleted);
        }

        /// <summary>Removes the behavior callbacks.</summary>
        /// <param name="behavior">The behavior.</param>
        /// <param name="onBegin">The begin callback to remove.</param>
        /// <param name="onEnd">The end callback to remove.</param>
        public void RemoveBehaviorCallbacks(OperationBehavior behavior, Action onBegin, Action onEnd)
        {
            _behaviorMangers[behavior].RemoveBehaviorListenerPair(onBegin, onEnd);
        }

        /// <summary>
        /// Adds an operation that will be done when a behavior begins
        /// </summary>
        /// <param name="behavior">The behavior behavior interested in.</param>
        /// <param name="onBehaviorBegun">The operation to be done when the behavior begins.</param>
        public void AddBehaviorBegunCallback(OperationBehavior behavior, Action onBehaviorBegun)
        {
            if (!_behaviorMangers.ContainsKey(behavior))
            {
                _behaviorMangers.Add(behavior, new BehaviorManager(_coord));
            }

            _behaviorMangers[behavior].AddBehaviorBegunListener(onBehaviorBegun);
        }

        /// <summary>
        /// Removes an operation that will be done when a behavior begins
        /// </summary>
        /// <param name="behavior">The behavior behavior interested in.</param>
        /// <param name="toRemove">The operation to be removed</param>
        public void RemoveBehaviorBegunCallback(OperationBehavior behavior, Action toRemove)
        {
            _behaviorMangers[behavior].RemoveBehaviorBegunListener(toRemove);
        }

        /// <summary>
        /// Adds an operation that will be done when a behavior expires
        /// </summary>
        /// <param name="behavior">The behavior behavior interested in.</param>
        /// <param name="onBehaviorDone">The operation to be done when the behavior done.</param>
        public void AddBehaviorDoneCallback(OperationBehavior behavior, Action onBehaviorDone)
        {
            if (!_behaviorMangers.ContainsKey(behavior))
            {
                _behaviorMangers.Add(behavior, new BehaviorManager(_coord));
            }

            _behaviorMangers[behavior].AddBehaviorDoneListener(onBehaviorDone);
        }

        /// <summary>
        /// Removes an operation that will be done when a behavior expires
        /// </summary>
        /// <param name="behavior">The behavior behavior interested in.</param>
        /// <param name="toRemove">The operation to be removed</param>
        public void RemoveBehaviorDoneCallback(OperationBehavior behavior, Action toRemove)
        {
            _behaviorMangers[behavior].RemoveBehaviorDoneListener(toRemove);
        }

        /// <summary>
        /// Schedules an operation. 
        /// The operation will not begin until all the behaviors in behaviorArg are complete. 
        /// The awaited task will not be completed until              after the operation completes and all the behaviors in behaviorArg are complete.
        /// </summary>
        /// <param name="a">The a.</param>
        /// <param name="behaviorArg">The behavior arg.</param>
        /// <param name="operName">Name of the oper.</param>
        /// <returns></returns>
        public Task ScheduleOperation(Func<Task> a, OperationBehavior behaviorArg, string operName)
        {
            ICollection<BehaviorManager> activeBehaviorManagers = new List<BehaviorManager>();

            // A key is selected when all of its bits are set in behaviorArg. For example,
            // behaviorArg = A | B selects the managers for A and for B. A key whose value is 0
            // always matches.
            foreach (OperationBehavior behavior in _behaviorMangers.Keys)
            {
                if ((behaviorArg & behavior) == behavior)
                {
                    activeBehaviorManagers.Add(_behaviorMangers[behavior]);
                }
            }

            // Begin is notified before the operation and end after it, so listeners see a behavior
            // as active for the whole operation.
            return NotifyBeginAsync(activeBehaviorManagers)
                .Then(a)
                .Then(() => NotifyEndAsync(activeBehaviorManagers));
        }

        /// <summary>
        /// Schedules an operation. 
        /// The operation will not begin until all the behaviors in behaviorArg are complete. 
        /// The awaited task will not be completed until after the operation completes and all the behaviors in behaviorArg are complete.
        /// </summary>
        /// <typeparam name="T"></typeparam>
        /// <param name="f">The f.</param>
        /// <param name="behaviorArg">The behavior arg.</param>
        /// <param name="operName">Name of the oper.</param>
        /// <returns></returns>
        public Task<T> ScheduleOperation<T>(Func<Task<T>> f, OperationBehavior behaviorArg, string operName)
        {
            ICollection<BehaviorManager> activeBehaviorManagers = new List<BehaviorManager>();

            foreach (OperationBehavior behavior in _behaviorMangers.Keys)
            {
                if ((behaviorArg & behavior) == behavior)
                {
                    activeBehaviorManagers.Add(_behaviorMangers[behavior]);
                }
            }

            return NotifyBeginAsync(activeBehaviorManagers)
                .Then(f)
                .Then(v => NotifyEndAsync(activeBehaviorManagers));
        }

        /// <summary>
        /// BehaviorManager verifies UI access, so its counters are only touched on the UI thread.
        /// The notice runs inline when already there, or else is scheduled there.
        /// </summary>
        private Task NotifyBeginAsync(IEnumerable<BehaviorManager> managers)
        {
            Action notifyBegin = () => managers.ForEach(b => b.BeginBehavior());
            // The inline path returns a completed no-op task, so callers await the same way on
            // either thread.
            if (_coord.CheckUIAccess())
            {
                notifyBegin();
                return Tasks.NoOp;
            }
            else
            {
                return _coord.ScheduleOnUI(notifyBegin);
            }
        }

        private Task NotifyEndAsync(IEnumerable<BehaviorManager> managers)
        {
            Action notifyEnd = () => managers.ForEach(b => b.EndBehavior());
            if (_coord.CheckUIAccess())
            {
                notifyEnd();
                return Tasks.NoOp;
            }
            else
            {
                return _coord.ScheduleOnUI(notifyEnd);
            }
        }
        #endregion

        #region Behavior Manager
        /// <summary>
        /// Counts how many operations of one behavior are running and fires listeners only when the
        /// count crosses between 0 and 1.
        /// </summary>
        private class BehaviorManager
        {
            private readonly ICoordinator _coord;

            #region Behavior Monitoring

            /// <summary>
            /// This is a nesting depth, not a flag. With two overlapping operations, begin fires at
            /// 0→1 but not at 1→2, and done fires only when the count goes from 1 back to 0.
            /// </summary>
            private int _behaviorCount = 0;
            internal void BeginBehavior()
            {
                _coord.VerifyUIAccess();
                _behaviorCount++;
                // Only the first concurrent operation raises begun; later ones just deepen the
                // count.
                if (_behaviorCount == 1)
                {
                    foreach (var action in _behaviorBegunCallbacks)
                    {
                        action();
                    }
                }
            }

            internal void EndBehavior()
            {
                _coord.VerifyUIAccess();
                _behaviorCount--;
                // Done fires only when the last running operation ends.
                if (_behaviorCount == 0)
                {
                    foreach (var action in _behaviorDoneCallbacks)
                    {
                        action();
                    }
                    // Deferred pairs are moved in only after the done callbacks have run. Their
                    // done callback must not fire here, because their begin never fired.
                    _callbacksToAdd.ForEach(p =>
                    {
                        _behaviorBegunCallbacks.Add(p.First);
                        _behaviorDoneCallbacks.Add(p.Second);
                    });
                    _callbacksToAdd.Clear();
                }
            }

            #endregion //Behavior Monitoring

            #region Manage Behavior handlers

            /// <summary>
            /// Begun and done lists are kept index-aligned only through the pair methods. The
            /// single-listener methods add and remove from one list alone.
            /// </summary>
            private readonly IList<Action> _behaviorBegunCallbacks = new List<Action>();
            private readonly IList<Action> _behaviorDoneCallbacks = new List<Action>();
            private readonly List<Pair<Action, Action>> _callbacksToAdd = new List<Pair<Action, Action>>();

            // If we are behaviorless, we add them right away, else we add them to _callbacksToAdd and add
            //  them the next time the behavior count returns to 0
            internal void AddBehaviorListenerPair(Action onBehaviorBegun, Action onBehaviorDone)
            {
                // While a behavior is running, adding a pair is deferred. Otherwise the new
                // listener would get a done call without having had a begin call.
                if (_behaviorCount == 0)
                {
                    _behaviorBegunCallbacks.Add(onBehaviorBegun);
                    _behaviorDoneCallbacks.Add(onBehaviorDone);
                }
                else
                {
                    _callbacksToAdd.Add(new Pair<Action, Action>(onBehaviorBegun, onBehaviorDone));
                }
            }

            internal void RemoveBehaviorListenerPair(Action onBehaviorBegun, Action onBehaviorDone)
            {
                // First check if the callback pair has not been added to our collections yet
                var pair = _callbacksToAdd.FirstOrDefault(p => p.First == onBehaviorBegun
                                                               && p.Second == onBehaviorDone);
                if (pair != null)
                {
                    _callbacksToAdd.Remove(pair);
                }
                else
                {
                    // Done is removed before begun, and the begun list is touched only if the done
                    // removal succeeded. An exception is raised if either half is missing.
                    if (!(_behaviorDoneCallbacks.Remove(onBehaviorDone) &&
                          _behaviorBegunCallbacks.Remove(onBehaviorBegun)))
                    {
                        throw new InvalidOperationException(
                            "Tried to remove a listener pair that was not subscribed");
                    }

                    // If a behavior is still running, the listener has seen its begin call,
                    //  so it gets its done call now
                    if (_behaviorCount > 0)
                    {
                        onBehaviorDone();
                    }
                }
            }

            /// <summary>
            /// Added at once even mid-behavior, so this listener first fires at the next 0→1
            /// transition.
            /// </summary>
            internal void AddBehaviorBegunListener(Action onBehaviorBegun)
            {
                _behaviorBegunCallbacks.Add(onBehaviorBegun);
            }

            /// <summary>
            /// Added at once, so if a behavior is running this listener fires when it ends, even
            /// though it never saw the begin.
            /// </summary>
            internal void AddBehaviorDoneListener(Action onBehaviorDone)
            {
                _behaviorDoneCallbacks.Add(onBehaviorDone);
            }

            internal void RemoveBehaviorBegunListener(Action toRemove)
            {
                // Removing a listener that is not present throws rather than being ignored.
                if (!_behaviorBegunCallbacks.Remove(toRemove))
                {
                    throw new InvalidOperationException(
                        "Tried to remove a listener that was not subscribed");
                }
            }

            internal void RemoveBehaviorDoneListener(Action toRemove)
            {
                if (!_behaviorDoneCallbacks.Remove(toRemove))
                {
                    throw new InvalidOperationException(
                        "Tried to remove a listener that was not subsrc");
                }
            }

            #endregion //Manage Behavior handlers

            #region Constructors

            internal BehaviorManager(ICoordinator coord)
            {
                if (coord == null)
                {
                    throw new ArgumentNullException("coord");
                }
                _coord = coord;
            }
            #endregion
        }
        #endregion
    }
}
