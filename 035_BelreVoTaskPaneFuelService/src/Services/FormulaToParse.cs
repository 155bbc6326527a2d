/*
 * Request arguments for parse_formula: formula text, screening flag, external arguments and date
 * merging; the constructor turns on ShouldAllowCompound, which callers can clear afterwards
 * through its setter.
 */
using System.Collections.Generic;

namespace BelreVo.TaskPane.FuelService.Services
{
    public class FormulaToParse : ServiceArgsBase
    {
        public FormulaToParse(string formula, bool isScreening, List<string> externalArguments, bool mergeDates)
            : base(ServiceVersion.TaskPaneService)
        {
            Formula = formula;
            ShouldAllowCompound = true;
            IsScreening = isScreening;
            ExternalArguments = externalArguments;
            MergeDates = mergeDates;
        }

        public string Formula { get; set; }

        public bool ShouldAllowCompound { get; set; }

        public bool IsScreening { get; set; }

        public List<string> ExternalArguments { get; set; }

        public bool MergeDates { get; set; }
    }
}
