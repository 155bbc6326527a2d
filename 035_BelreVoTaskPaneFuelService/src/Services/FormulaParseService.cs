/*
 * Sends a formula to the parse_formula request and returns the deserialized ParsedFormula; any
 * exception is logged and the ParsedFormula created beforehand is returned.
 */
using System;
using BelreVo.TaskPane.FuelService.Models;
using Newtonsoft.Json;

namespace BelreVo.TaskPane.FuelService.Services
{
    internal static class FormulaParseService
    {
        internal static ParsedFormula ParseFormula(FormulaToParse formulaToParse)
        {
            var service = new ParsedFormula();
            try
            {
                var response = ServiceManager.ServiceRequest("parse_formula", formulaToParse);
                // Assigned without a null check, so a reply that deserializes to null is returned
                // as null.
                service = JsonConvert.DeserializeObject<ParsedFormula>(response);
            }
            catch (Exception exception)
            {
                ServiceManager.LogException(exception);
            }

            return service;
        }
    }
}
