/*
 * Request arguments for validate_fql_codes: the codes to check and a screening flag;
 * IncludeDefinitions is read-only and always true.
 */
using System.Collections.Generic;

namespace BelreVo.TaskPane.FuelService.Services
{
    public class FqlCodeValidationServiceArgs : ServiceArgsBase
    {
        public FqlCodeValidationServiceArgs(List<string> fqlCodes, bool isScreening) : base(ServiceVersion.TaskPaneService)
        {
            FqlCodes = fqlCodes;
            IsScreening = isScreening;
        }

        public List<string> FqlCodes { get; set; }

        public bool IncludeDefinitions { get { return true; } }

        public bool IsScreening { get; set; }
    }
}
