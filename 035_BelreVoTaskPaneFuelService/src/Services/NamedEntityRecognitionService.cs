/*
 * Sends a set of symbols, and optionally data sets, to the named_entity_recognition service call
 * and deserializes the reply into NamedEntityResponse.
 */
using BelreVo.TaskPane.FuelService.Models;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;


namespace BelreVo.TaskPane.FuelService.Services
{
    public class NamedEntityRecognitionServiceArgs : ServiceArgsBase
    {
        public ISet<string> Symbols { get; set; }
        public ISet<string> DataSets { get; set; }

        public bool PruneResults { get; set; }

        public NamedEntityRecognitionServiceArgs(ISet<string> symbols, ISet<string> dataSets = null)
        {
            Symbols = symbols;
            DataSets = dataSets;
            // PruneResults always starts true, and dataSets is null when the caller omits it.
            PruneResults = true;
        }
    }

    static class NamedEntityRecognitionService
    {
        internal static NamedEntityResponse PerformNamedEntityRecognition(NamedEntityRecognitionServiceArgs args)
        {
            var result = new NamedEntityResponse();

            try
            {
                // The empty NamedEntityResponse is returned only when an exception is logged.
                // Otherwise the deserialized value is returned as is.
                result = JsonConvert.DeserializeObject<NamedEntityResponse>(ServiceManager.ServiceRequest("named_entity_recognition", args));
            }
            catch (Exception e)
            {
                ServiceManager.LogException(e);
            }
            return result;
        }
    }
}
