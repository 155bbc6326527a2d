/*
 * Saves a formula and its descriptive fields through the save_formula service call, and returns
 * whether it succeeded, a message and an overwrite-warning flag.
 */
using Newtonsoft.Json;
using System;


namespace BelreVo.TaskPane.FuelService.Services
{
    public class SaveFormulaServiceArgs : ServiceArgsBase
    {
        public string Name { get; set; }
        public bool IsScreening { get; set; }
        public string Description { get; set; }
        public string Library { get; set; }
        public string Analyst { get; set; }
        public string Equivalence { get; set; }
        public string Date { get; set; }
        public string Heading { get; set; }
        public string LongDescription { get; set; }
        public string Category { get; set; }
        public string RelativeType { get; set; }
        public string ExcelFormat { get; set; }
        public bool IgnoreOverwriteWarning { get; set; }


        /// <summary>
        /// Parameter order differs from property order: heading, longDescription and category come
        /// before date, so positional callers must follow this list. IgnoreOverwriteWarning is not
        /// a parameter and stays false unless set after construction.
        /// </summary>
        public SaveFormulaServiceArgs(string name, bool isScreening, string description, string library, string analyst, string equivalence, string heading, string longDescription, string category, string date, string relativeType, string excelFormat) : base(1)
        {
            Name = name;
            IsScreening = isScreening;
            Description = description;
            Library = library;
            Analyst = analyst;
            Equivalence = equivalence;
            Heading = heading;
            LongDescription = longDescription;
            Category = category;
            Date = date;
            RelativeType = relativeType;
            ExcelFormat = excelFormat;
        }
    }

    public class SaveFormulaResult
    {
        public bool IsSuccess { get; set; }
        public string Message { get; set; }
        public bool ShowOverwriteWarning { get; set; }

    }

    static class SaveFormulaService
    {
        internal static SaveFormulaResult SaveFormula(SaveFormulaServiceArgs args)
        {
            try
            {
                return JsonConvert.DeserializeObject<SaveFormulaResult>(ServiceManager.ServiceRequest("save_formula", args));
            }
            catch (Exception e)
            {
                ServiceManager.LogException(e);
                // Any exception yields a failed result with a fixed message and
                // ShowOverwriteWarning false. A normal reply is returned as deserialized and may
                // be null.
                return new SaveFormulaResult { IsSuccess = false, Message = "Failed to save formula" };
            }
        }
    }
}
