/*
 * Fetches the option lists and default author used when saving a formula, through the
 * save_formula_info service call.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;


namespace BelreVo.TaskPane.FuelService.Services
{
    public class SaveFormulaInfoServiceArgs : ServiceArgsBase
    {

        public bool IsScreening { get; set; }

        /// <summary>
        /// 1 is passed to the ServiceArgsBase constructor.
        /// </summary>
        public SaveFormulaInfoServiceArgs(bool isScreening) : base(1)
        {
            IsScreening = isScreening;
        }
    }

    public class SaveFormulaInfoResult
    {
        public List<string> CustomLibraries { get; set; }
        public List<string> CustomCategories { get; set; }
        public List<string> ExcelFormats { get; set; }
        public List<string> RelativeTypes { get; set; }
        public string DefaultAuthor { get; set; }

    }

    static class SaveFormulaInfoService
    {
        internal static SaveFormulaInfoResult SaveFormulaInfo(SaveFormulaInfoServiceArgs args)
        {
            try
            {
                return JsonConvert.DeserializeObject<SaveFormulaInfoResult>(ServiceManager.ServiceRequest("save_formula_info", args));
            }
            catch (Exception e)
            {
                ServiceManager.LogException(e);
                // On an exception the caller gets an empty result with every list and
                // DefaultAuthor null, so the lists must be null-checked. A normal reply is
                // returned as deserialized.
                return new SaveFormulaInfoResult();
            }
        }
    }
}
