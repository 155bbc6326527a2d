/*
 * Maps service names to routing strategies built from ServiceInfo and invokes them. Initialize
 * first builds one DataDirectService per DataDirect definition id. It then looks up the primary
 * and optional secondary service for each mapping, picks a strategy class and attaches the
 * mapping's overrides, timing flag and expiry. Before Initialize succeeds, and for names with no
 * mapping, Invoke uses a fallback DataDirectService and the query methods return defaults. Lookups
 * use a Dictionary with the default comparer, so names must match exactly, including case.
 */
using System;
using System.Collections.Generic;

namespace BelreVo.TaskPane.FuelService
{
    public class ServiceRouter
    {
        /// <summary>
        /// Ties one mapped name to its strategy and settings; its Invoke passes the stored
        /// overrides to the strategy.
        /// </summary>
        class FuelServiceDefinition
        {
            readonly ServiceStrategyBase _serviceStrategy;

            public FuelServiceDefinition(ServiceStrategyBase strategy)
            {
                _serviceStrategy = strategy;
            }

            public int CacheExpiry { get; set; }
            public bool LogTiming { get; set; }

            public ServiceInvokeOverrides ServiceOverrides { get; set; }

            public ServiceResult Invoke(string service, string input, Action<string> progressCallbackAction)
            {
                return _serviceStrategy.Invoke(service, input, ServiceOverrides, progressCallbackAction);
            }
        }

        Dictionary<string, ServiceBase> _serviceDefinitions;

        Dictionary<string, FuelServiceDefinition> _fuelServiceDefinitions;

        /// <summary>
        /// One shared static instance, returned to every caller that asks about an unmapped
        /// service.
        /// </summary>
        private static readonly ServiceInvokeOverrides _defaultServiceInvokeOverrides = new ServiceInvokeOverrides();

        public ServiceResult Invoke(string service, string input, Action<string> progressCallbackAction)
        {
            // Unmapped names go to a new DataDirectService for "FuelSecure" with a 120-second
            // timeout and a 50-second long-running deadline. That path drops the progress
            // callback.
            return (_fuelServiceDefinitions != null && _fuelServiceDefinitions.ContainsKey(service)) ? _fuelServiceDefinitions[service].Invoke(service, input, progressCallbackAction) : new DataDirectService("FuelSecure", 120, 50).Invoke(service, input);
        }

        public bool ShouldLogTiming(string service)
        {
            return (_fuelServiceDefinitions != null && _fuelServiceDefinitions.ContainsKey(service)) && _fuelServiceDefinitions[service].LogTiming;
        }

        public int ExpiryHours(string service)
        {
            return (_fuelServiceDefinitions != null && _fuelServiceDefinitions.ContainsKey(service)) ? _fuelServiceDefinitions[service].CacheExpiry : 0;
        }

        /// <summary>
        /// If any routing part is missing, this returns without changing the current maps. A null
        /// info throws, and ServiceRouterFactory logs the error.
        /// </summary>
        public virtual void Initialize(ServiceInfo info)
        {
            if (info.ServiceRoutingInfo == null
                || info.ServiceRoutingInfo.ServiceDefinitions == null
                || info.ServiceRoutingInfo.FuelServiceMappings == null)
            {
                return;
            }

            _serviceDefinitions = PopulateServiceDefinitions(info);
            // Built after the service definitions, because each mapping looks up its services
            // there.
            _fuelServiceDefinitions = PopulateFuelServiceDefinitions(info, _serviceDefinitions);
        }

        public ServiceInvokeOverrides GetServiceOverrides(string service)
        {
            return (_fuelServiceDefinitions != null && _fuelServiceDefinitions.ContainsKey(service)) ? _fuelServiceDefinitions[service].ServiceOverrides : _defaultServiceInvokeOverrides;
        }

        static Dictionary<string, ServiceBase> PopulateServiceDefinitions(ServiceInfo info)
        {
            var serviceDefinitions = new Dictionary<string, ServiceBase>();
            var infoServiceDefinitions = info.ServiceRoutingInfo.ServiceDefinitions;
            foreach (var serviceId in infoServiceDefinitions.Keys)
            {
                var infoServiceDefinition = infoServiceDefinitions[serviceId];

                // Only DataDirect definitions are built; RunApp and TORVOZO ids are skipped, so any
                // mapping that names them is dropped with an error.
                switch (infoServiceDefinition.Type)
                {
                    case ServiceDefinitionInfo.ServiceType.DataDirect:
                        serviceDefinitions[serviceId] = new DataDirectService(infoServiceDefinition.ServiceName, infoServiceDefinition.Timeout, infoServiceDefinition.LongRunningDeadline);
                        break;

                    default:
                        break;
                }
            }

            return serviceDefinitions;
        }

        static Dictionary<string, FuelServiceDefinition> PopulateFuelServiceDefinitions(ServiceInfo info, Dictionary<string, ServiceBase> serviceDefinitions)
        {
            var fuelServiceDefinitions = new Dictionary<string, FuelServiceDefinition>();
            var infoFuelServiceMappings = info.ServiceRoutingInfo.FuelServiceMappings;
            foreach (var fuelServiceId in infoFuelServiceMappings.Keys)
            {
                var infoFuelServiceDefinition = infoFuelServiceMappings[fuelServiceId];

                // A mapping whose primary id has no DataDirect definition is logged and left out,
                // so that name falls back to the default service.
                if (!serviceDefinitions.ContainsKey(infoFuelServiceDefinition.Primary))
                {
                    FuelServiceLogger.Error("Unable to find supported service type: " + infoFuelServiceDefinition.Primary);
                    continue;
                }

                ServiceBase primaryServiceBase = serviceDefinitions[infoFuelServiceDefinition.Primary];

                ServiceBase secondaryServiceBase = null;
                if (!string.IsNullOrEmpty(infoFuelServiceDefinition.Secondary))
                {
                    if (!serviceDefinitions.ContainsKey(infoFuelServiceDefinition.Secondary))
                    {
                        // An unknown secondary is logged, but the mapping is still built, with
                        // null as its secondary.
                        FuelServiceLogger.Error("Unable to find supported service type: " + infoFuelServiceDefinition.Secondary);
                    }
                    else
                    {
                        secondaryServiceBase = serviceDefinitions[infoFuelServiceDefinition.Secondary];
                    }
                }

                ServiceStrategyBase strategy;
                // Any value other than the three named ones, including PrimaryOnly, gets a
                // primary-only strategy. The two failover cases differ only in their last
                // argument.
                switch (infoFuelServiceMappings[fuelServiceId].Strategy)
                {
                    case FuelServiceStrategyInfo.ServiceStrategy.PrimaryFailoverSecondary:
                        strategy = new PrimaryFailoverSecondaryServiceStrategy(primaryServiceBase, secondaryServiceBase, false);
                        break;

                    case FuelServiceStrategyInfo.ServiceStrategy.PrimaryLogSecondary:
                        strategy = new PrimaryLogSecondaryServiceStrategy(primaryServiceBase, secondaryServiceBase);
                        break;

                    case FuelServiceStrategyInfo.ServiceStrategy.PrimaryFailoverAndLogSecondary:
                        strategy = new PrimaryFailoverSecondaryServiceStrategy(primaryServiceBase, secondaryServiceBase, true);
                        break;

                    default:
                        strategy = new PrimaryOnlyServiceStrategy(primaryServiceBase);
                        break;
                }

                // Both orders are always stored, even when the info carries unset overrides.
                var serviceOverrides = new ServiceInvokeOverrides();
                serviceOverrides.AddOverrides(ServiceInvokeOverrides.ServiceOrder.Primary, infoFuelServiceDefinition.PrimaryServiceOverrides);
                serviceOverrides.AddOverrides(ServiceInvokeOverrides.ServiceOrder.Secondary, infoFuelServiceDefinition.SecondaryServiceOverrides);

                // Expiry becomes CacheExpiry, which ExpiryHours returns.
                fuelServiceDefinitions[fuelServiceId] = new FuelServiceDefinition(strategy) { LogTiming = infoFuelServiceDefinition.LogTiming, CacheExpiry = infoFuelServiceDefinition.Expiry, ServiceOverrides = serviceOverrides };
            }

            return fuelServiceDefinitions;
        }
    }
}
