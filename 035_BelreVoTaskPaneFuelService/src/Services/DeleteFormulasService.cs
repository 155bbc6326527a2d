/*
 * Asks the service to delete named formulas from a library through delete_formulas, and returns
 * the deleted list or an error message.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;


namespace BelreVo.TaskPane.FuelService.Services
{
    public class DeleteFormulasServiceArgs : ServiceArgsBase
    {
        public string Library { get; set; }
        public List<string> Formulas { get; set; }
        public bool IsScreening { get; set; }

        /// <summary>
        /// Constructor order is library, formulas, isScreening; 1 is passed to the ServiceArgsBase
        /// constructor.
        /// </summary>
        public DeleteFormulasServiceArgs(string library, List<string> formulas, bool isScreening) : base(1)
        {
            IsScreening = isScreening;
            Library = library;
            Formulas = formulas;
        }
    }

    public class DeleteFormulasResult
    {
        public string ErrorMessage { get; set; }

        public List<string> DeletedFormulas { get; set; }
    }

    static class DeleteFormulasService
    {
        internal static DeleteFormulasResult DeleteFormulas(DeleteFormulasServiceArgs args)
        {
            try
            {
                return JsonConvert.DeserializeObject<DeleteFormulasResult>(ServiceManager.ServiceRequest("delete_formulas", args));
            }
            catch (Exception e)
            {
                ServiceManager.LogException(e);
                // On any exception the caller still gets a result object, with DeletedFormulas
                // left null and a fixed error message. A normal reply is returned as deserialized.
                return new DeleteFormulasResult { ErrorMessage = "Failed to delete formulas" };
            }
        }
    }
}
