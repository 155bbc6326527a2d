/*
 * Looks up company information for a symbol through the get_company_info service call and
 * deserializes the reply into CompanyInfo.
 */
using System;
using Newtonsoft.Json;
using BelreVo.TaskPane.FuelService.Models;

namespace BelreVo.TaskPane.FuelService.Services
{
    public class CompanyInfoServiceArgs : ServiceArgsBase
    {
        public string Symbol { get; set; }
        public bool ExtraInfoTypeaheadCategory { get; set; }

        /// <summary>
        /// extraInfoTypeaheadCategory defaults to false, and 1 is passed to the ServiceArgsBase
        /// constructor.
        /// </summary>
        public CompanyInfoServiceArgs(string symbol, bool extraInfoTypeaheadCategory = false) : base(1)
        {
            Symbol = symbol;
            ExtraInfoTypeaheadCategory = extraInfoTypeaheadCategory;
        }
    }

    static class CompanyInfoService
    {
        internal static CompanyInfo GetCompanyInfo(CompanyInfoServiceArgs args)
        {
            var result = new CompanyInfo();

            try
            {
                // An empty CompanyInfo is returned only if an exception is logged. A successful
                // call returns whatever the deserializer yields, which may be null.
                result = JsonConvert.DeserializeObject<CompanyInfo>(ServiceManager.ServiceRequest("get_company_info", args));

            }
            catch (Exception e)
            {
                ServiceManager.LogException(e);
            }
            return result;
        }
    }
}
