/*
 * Tracks which controller owns each group of parameters that share a ParameterIdentifier and
 * notifies subscribers when that controller changes. Every lookup finds the group by identifier
 * and creates an empty one on first use. SetController and ClearController replace the group's
 * controller and raise ParameterControllerChanged once for each parameter in the group that is
 * still alive. Parameters are held by weak reference, and a periodic purge drops groups whose
 * parameters have all been collected. The class is exported as a single shared instance.
 */
namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel.Composition;
    using System.Diagnostics.Contracts;
    using System.Linq;
    using Core;

    [Export(typeof(IParameterRegistry))]
    [PartCreationPolicy(System.ComponentModel.Composition.CreationPolicy.Shared)]
    internal class ParameterRegistry : IParameterRegistry
    {
        /// <summary>
        /// Purge scans the dictionary only on every 1000th call; for example, the 1000th and the
        /// 2000th SetController or ClearController calls trigger a scan.
        /// </summary>
        const int PurgeFrequency = 1000;

        readonly WeakAwareEvent<ParameterControllerChangedEventArgs> _parameterControllerChanged = new WeakAwareEvent<ParameterControllerChangedEventArgs>();
        readonly Dictionary<ParameterIdentifier, ParameterInfo> _paramInfo = new Dictionary<ParameterIdentifier, ParameterInfo>();
        /// <summary>
        /// Advanced only by SetController and ClearController through Purge; Register and
        /// GetController do not count.
        /// </summary>
        int _purgeCount;

        #region IParameterRegistry Members

        public event EventHandler<ParameterControllerChangedEventArgs> ParameterControllerChanged
        {
            add { _parameterControllerChanged.Add(value); }
            remove { _parameterControllerChanged.Remove(value); }
        }

        public void Register(ApplicationParameter parameter)
        {
            Contract.Requires(parameter != null);
            var paramInfo = GetInfo(parameter.Identifier);
            paramInfo.Add(parameter);
        }

        public IParameterController GetController(ApplicationParameter parameter)
        {
            Contract.Requires(parameter != null);
            // An unknown identifier gets a new empty entry, so an unregistered parameter yields a
            // null controller rather than an exception.
            return GetInfo(parameter.Identifier).Controller;
        }

        public void SetController(ParameterIdentifier parameter, IParameterController controller)
        {
            Contract.Requires(parameter != null);
            Contract.Requires(controller != null);
            Purge();

            var paramInfo = GetInfo(parameter);
            var old = paramInfo.Controller;

            // Assigning the controller the group already has raises no events.
            if (old != controller)
            {
                paramInfo.Controller = controller;
                // One event per live parameter. With no live parameters, the controller is still
                // stored but no one is notified.
                foreach (var subparam in paramInfo.Parameters)
                {
                    var args = new ParameterControllerChangedEventArgs(subparam, old, controller);
                    _parameterControllerChanged.Invoke(this, args);
                }
            }
        }

        public void ClearController(ParameterIdentifier parameter)
        {
            Contract.Requires(parameter != null);
            Purge();

            var paramInfo = GetInfo(parameter);
            var old = paramInfo.Controller;

            // Clearing an identifier that has no controller raises nothing, though GetInfo may
            // just have created its entry.
            if (old != null)
            {
                paramInfo.Controller = null;
                foreach (var subparam in paramInfo.Parameters)
                {
                    var args = new ParameterControllerChangedEventArgs(subparam, old, null);
                    _parameterControllerChanged.Invoke(this, args);
                }
            }
        }

        #endregion

        /// <summary>
        /// Get-or-add: every path through the registry, ClearController included, leaves an entry
        /// behind for the identifier it looked up.
        /// </summary>
        ParameterInfo GetInfo(ParameterIdentifier paramId)
        {
            ParameterInfo info;
            if (!_paramInfo.TryGetValue(paramId, out info))
                _paramInfo[paramId] = info = new ParameterInfo();
            return info;
        }

        void Purge()
        {
            _purgeCount++;
            if (_purgeCount % PurgeFrequency == 0)
            {
                // Removes every group with no live parameters, along with any controller stored on
                // it. A group given a controller before any Register call can therefore be dropped
                // here.
                _paramInfo.RemoveWhere(kv => !(kv.Value.Parameters.Any()));
            }
        }

        /// <summary>
        /// Holds its target weakly but caches the target's hash at construction, so the set can
        /// still hash the entry after the target has been collected.
        /// </summary>
        private class HashedWeakReference<T> : IEquatable<HashedWeakReference<T>> where T : class
        {
            WeakReference _ref;
            int _hashCode;

            public T Value
            {
                get { return (T)_ref.Target; }
            }

            public HashedWeakReference(T paramId)
            {
                _ref = new WeakReference(paramId, true);
                _hashCode = paramId.GetHashCode();
            }

            #region IEquatable<HashedWeakReference<T>> Members

            public bool Equals(HashedWeakReference<T> other)
            {
                if (other == null)
                    return false;

                var a = _ref.Target;
                var b = other._ref.Target;

                // Two entries match only while this one's target is alive and both point to the
                // same object. Once the target is collected, the entry equals nothing, not even
                // itself.
                return _ref.IsAlive && a == b;
            }

            public override bool Equals(object obj)
            {
                // Invoke the strongly typed Equals method
                return Equals(obj as HashedWeakReference<T>);
            }

            public override int GetHashCode()
            {
                return _hashCode;
            }

            #endregion
        }

        private class ParameterInfo
        {
            HashSet<HashedWeakReference<ApplicationParameter>> _params = new HashSet<HashedWeakReference<ApplicationParameter>>();

            public IParameterController Controller { get; set; }

            public IEnumerable<ApplicationParameter> Parameters
            {
                // Reads each weak entry when enumerated and skips collected ones, so the result
                // can shrink between enumerations.
                get { return _params.Select(w => w.Value).Where(p => p != null); }
            }

            public void Add(ApplicationParameter parameter)
            {
                // Registering the same live parameter twice keeps one entry, since same-target
                // entries share a hash and compare equal.
                _params.Add(new HashedWeakReference<ApplicationParameter>(parameter));
            }
        }
    }
}
