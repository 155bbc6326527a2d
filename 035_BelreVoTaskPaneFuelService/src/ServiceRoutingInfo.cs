/*
 * JSON-bound routing tables: service definitions by id and strategy mappings by service name, both
 * required by ServiceRouter.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace BelreVo.TaskPane.FuelService
{
    public class ServiceRoutingInfo
    {
        public Dictionary<string, ServiceDefinitionInfo> ServiceDefinitions { get; set; }
        public Dictionary<string, FuelServiceStrategyInfo> FuelServiceMappings { get; set; }
    }
}
