/*
 * Holds one entry per service type, each behind a wrapper that either stores a ready value or
 * defers creation to a factory through Lazy<T>. Register and RegisterLazy share one key space, so
 * a type registered one way cannot also be registered the other way. GetService resolves an entry
 * and, for lazy entries, creates the value on first request; Services forces creation of every
 * entry, while ServicesThatAreInitialized reports only values that already exist.
 */
namespace BelreVo.Platform.Application.ICS.Core
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;
using System.Linq;

    /// <summary>
    /// Provides a thread-safe registry of services keyed by type, where each type may be registered only once.
    /// </summary>
    /// <remarks>
    /// This serivce provider is intended to contain objects for the life of the application, it does not do any sort
    /// of bookkeeping to support IDisposable and assume all services last for the life of the application.
    /// </remarks>
    public class ServiceProvider : IServiceProvider
    {
        readonly ConcurrentDictionary<Type, BaseLazyWrapper> _Services =
           new ConcurrentDictionary<Type, BaseLazyWrapper>();

        public IEnumerable<object> Services
        {
            // A deferred query: each enumeration calls GetValue again, which runs any lazy factory
            // that has not run yet.
            get { return _Services.Select(serv => serv.Value.GetValue()); }
        }

        public IEnumerable<object> ServicesThatAreInitialized
        {
            get
            {
                var serviceList = new List<object>();
                foreach (var service in _Services)
                {
                    object serviceVal;
                    // Lazy entries whose factory has not run are skipped, so building this list
                    // never triggers creation.
                    if (service.Value.TryGetValue(out serviceVal))
                        serviceList.Add(serviceVal);
                }

                return serviceList;
            }
        }

        public void Register<TService>(TService svc)
        {
            Contract.Requires(svc != null);

            var type = typeof(TService);
            // TryAdd makes the duplicate check atomic, so concurrent registrations of one type
            // leave a single winner and the others throw.
            if (!_Services.TryAdd(type, new ValWrapper<TService>(svc)))
                throw new InvalidOperationException("Duplicate service registration");
        }

        public void RegisterLazy<TService>(Func<TService> initFunc)
        {
            Contract.Requires(initFunc != null);

            var type = typeof(TService);
            if (!_Services.TryAdd(type, new LazyWrapper<TService>(initFunc)))
                throw new InvalidOperationException("Duplicate service registration");
        }

        public object GetService(Type serviceType)
        {
            Contract.Requires(serviceType != null);

            BaseLazyWrapper lzy;
            // An unregistered type yields null, which GetServiceOrThrow turns into an exception.
            if (!_Services.TryGetValue(serviceType, out lzy)) return null;
            return lzy.GetValue();
        }

        /// <summary>
        /// Gives the dictionary one value type for eager and lazy entries; TryGetValue reports a
        /// value only when it exists without running a factory.
        /// </summary>
        private abstract class BaseLazyWrapper
        {
            internal abstract object GetValue();
            internal abstract bool TryGetValue(out object o);
        }

        private sealed class ValWrapper<T> : BaseLazyWrapper
        {
            private readonly T _value;

            internal ValWrapper(T value)
            {
                _value = value;
            }
            internal override object GetValue()
            {
                return _value;
            }

            internal override bool TryGetValue(out object o)
            {
                o = _value;
                return true;
            }
        }

        private sealed class LazyWrapper<T> : BaseLazyWrapper
        {
            private readonly Lazy<T> _lazyValue;

            internal LazyWrapper(Func<T> initFunc)
            {
                // The Func constructor of Lazy<T> uses execution-and-publication mode, so the
                // factory runs at most once even under concurrent GetService calls, and an
                // exception it throws is cached and rethrown on later reads.
                _lazyValue = new Lazy<T>(initFunc);
            }

            internal override object GetValue()
            {
                return _lazyValue.Value;
            }

            internal override bool TryGetValue(out object o)
            {
                o = _lazyValue.IsValueCreated ? _lazyValue.Value : null;
                return _lazyValue.IsValueCreated;
            }
        }
    }
}
