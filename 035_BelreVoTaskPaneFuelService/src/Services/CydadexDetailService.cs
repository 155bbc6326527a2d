/*
 * Builds audit request arguments from a caller-supplied callback and fetches audit detail data
 * through the cydadex_audit service call. CydadexDetailServiceAuditInformation holds the callback
 * and, once ExecuteDatalinkCallback has run, the CydadexDetailServiceArgs built from its result.
 * GetAuditDataFromDetailService sends those arguments, deserializes the reply into
 * DetailServiceData and writes the sent formula text onto its audit data.
 */
using BelreVo.TaskPane.FuelService.Models;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace BelreVo.TaskPane.FuelService.Services
{
    public class CydadexDetailServiceAuditInformation
    {
        public Func<Dictionary<string,string>> DatalinkCallback { get; set; }

        /// <summary>
        /// Null until ExecuteDatalinkCallback has completed. Each successful call replaces it.
        /// </summary>
        public CydadexDetailServiceArgs CydadexDetailServiceArgs { get; private set; }

        public CydadexDetailServiceAuditInformation(Func<Dictionary<string,string>> datalinkCallback)
        {
            DatalinkCallback = datalinkCallback;
        }

        /// <summary>
        /// Has no exception handling. A null callback throws out of this method, and so does a
        /// result missing any of the six keys (KeyNotFoundException). Either way the previous args
        /// stay in place.
        /// </summary>
        public void ExecuteDatalinkCallback()
        {
            var result = DatalinkCallback();

            // Keys map onto constructor parameters by position: identifier becomes Symbol, scaling
            // becomes TargetScale, and category becomes CategoryInformation.
            string category = result["category"];
            string companyName = result["companyName"];
            string datalinkId = result["datalinkId"];
            string identifier = result["identifier"];
            string scaling = result["scaling"];
            string formulaCellContents = result["formulaCellContents"];

            CydadexDetailServiceArgs = new CydadexDetailServiceArgs(category, companyName, datalinkId, identifier, scaling, formulaCellContents);
        }
    }

    public class CydadexDetailServiceArgs : ServiceArgsBase
    {
        private const int CurrentVersion = 1;

        public CydadexDetailServiceArgs(string categoryInformation, string companyName, string datalinkId, string symbol, string targetScale, string formulaCellContents) : 
            base(CurrentVersion)
        {
            CategoryInformation = categoryInformation;
            CompanyName = companyName;
            DatalinkId = datalinkId;
            Symbol = symbol;
            TargetScale = targetScale;
            FormulaCellContents = formulaCellContents;
        }

        public string CategoryInformation { get; private set; }

        public string CompanyName { get; private set; }

        public string DatalinkId { get; private set; }

        public string Symbol { get; private set; }

        public string TargetScale { get; private set; }

        public string FormulaCellContents { get; private set; }
    }

    static class CydadexDetailService
    {
        internal static DetailServiceData GetAuditDataFromDetailService(CydadexDetailServiceArgs args)
        {
            try
            {
                DetailServiceData result = new DetailServiceData();
                result = IntDecimalJsonConvert.DeserializeObject<DetailServiceData>(ServiceManager.ServiceRequest("cydadex_audit", args));
                // Formula is overwritten with the cell contents that were sent. If the
                // deserialized result or its AuditData is null, the resulting
                // NullReferenceException is caught, logged, and null is returned.
                result.AuditData.Formula = args.FormulaCellContents;
                return result;
            }
            catch (Exception e)
            {
                ServiceManager.LogException(e);
            }

            return null;
        }
    }
}
