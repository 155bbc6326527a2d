/*
 * Answers service lookups from its own type-keyed registrations first and falls back to a wrapped
 * provider, so a caller can shadow or add services without changing the base provider.
 */
namespace BelreVo.Platform.Application.ICS.Core
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.Contracts;

    /// <summary>
    /// Overlays another service provider with its own services.
    /// </summary>
    public class OverlayServiceProvider : IServiceProvider
    {
        private readonly IServiceProvider _BaseServices;
        private readonly IDictionary<Type, object> _Services;

        /// <summary>
        /// Instantiates the <see cref="OverlayServiceProvider"/> with an existing service provider
        /// </summary>
        public OverlayServiceProvider(IServiceProvider baseServices)
        {
            Contract.Requires(baseServices != null);
            _BaseServices = baseServices;
            _Services = new Dictionary<Type, object>();
        }

        public void Register<TService>(TService svc)
        {
            Contract.Requires(svc != null);

            // The key is the static type argument, not the runtime type: Register<IFoo>(impl) is
            // found by GetService(typeof(IFoo)) but not by the concrete class's type.
            var type = typeof(TService);
            if (_Services.ContainsKey(type))
                throw new InvalidOperationException("Duplicate service registration");

            _Services[type] = svc;
        }

        public object GetService(Type serviceType)
        {
            Contract.Requires(serviceType != null);

            object svc;
            // A local registration shadows any service of the same type in the base; a miss here
            // returns whatever the base returns, possibly null.
            if (!_Services.TryGetValue(serviceType, out svc))
                svc = _BaseServices.GetService(serviceType);

            return svc;
        }
    }
}
