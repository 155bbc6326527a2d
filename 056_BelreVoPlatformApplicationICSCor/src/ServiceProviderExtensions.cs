/*
 * Typed wrappers over IServiceProvider.GetService: one casts the result, the others turn a null
 * result into an InvalidOperationException.
 */
namespace BelreVo.Platform.Application.ICS.Core
{
    using System;

    public static class ServiceProviderExtensions
    {
        public static TService GetService<TService>(this IServiceProvider sp)
        {
            return (TService)sp.GetService(typeof(TService));
        }

        /// <summary>
        /// The class constraint makes the null check meaningful, so null here means the provider
        /// returned no such service.
        /// </summary>
        public static TService GetServiceOrThrow<TService>(this IServiceProvider sp, string errorMessage)
            where TService : class
        {
            var svc = sp.GetService<TService>();
            if (svc == null)
                throw new InvalidOperationException(errorMessage);

            return svc;
        }

        public static TService GetServiceOrThrow<TService>(this IServiceProvider sp)
            where TService : class
        {
            // Only the short type name is used, so a missing IClock gives "A service of type
            // 'IClock' is required".
            return sp.GetServiceOrThrow<TService>(string.Format("A service of type '{0}' is required", typeof(TService).Name));
        }
    }
}
