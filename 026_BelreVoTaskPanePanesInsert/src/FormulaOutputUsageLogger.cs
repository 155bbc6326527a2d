/*
 * Adds formula details to usage logging. Besides the base event, it logs one extra event if any
 * used formula is custom, and it records every used code as a recent formula. All values are read
 * from the view model at logging time, which both outputters do before resetting the workspace.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using System.Linq;
using System.Collections.Generic;

namespace BelreVo.TaskPane.Panes.Insert
{
    public class FormulaOutputUsageLogger : OutputUsageLogger
    {
        protected InsertControlViewModelBase _vm;

        public FormulaOutputUsageLogger(string entry, InsertControlViewModelBase vm)
            : base(entry)
        {
            _vm = vm;
        }

        public override void LogUsage()
        {
            base.LogUsage();

            var formulaNames = _vm.FormulaWorkspaceViewModel.GetUsedCodes();
            // IsScreening is passed to every cache lookup and GetFormula call.
            var isScreeningDescending = _vm.Options.Mode.IsScreening;
            foreach (var formulaName in formulaNames)
            {
                // GetFormula is reached only for cached names. The break limits this to at most
                // one InsertCustomFormula event per call.
                if (FormulaFactory.IsFormulaInCache(formulaName, isScreeningDescending) && FormulaFactory.GetFormula(formulaName, isScreeningDescending, false).IsCustom)
                {
                    TPLogger.LogSidebarEvent("InsertCustomFormula", null);
                    break;
                }
            }

            // Every used code is recorded, whether cached or not.
            foreach (var formulaName in formulaNames)
                _vm.FormulaListViewModel.AddRecentFormula(formulaName);
        }

        protected override Dictionary<string, string> UsageLogParameters
        {
            get
            {
                var parameters = new Dictionary<string, string>();

                var formulaNames = _vm.FormulaWorkspaceViewModel.GetUsedCodes();
                // FormulaName is left out when no codes are used, and Formula when FullOutput is
                // null.
                if (formulaNames.Count > 0)
                {
                    var joinedFormulaNames = string.Join(",", formulaNames.ToArray());
                    parameters.Add("FormulaName", joinedFormulaNames);
                }

                if (_vm.FormulaWorkspaceViewModel.FullOutput != null)
                {
                    var joinedFormulas = string.Join(",", _vm.FormulaWorkspaceViewModel.FullOutput.ToArray());
                    parameters.Add("Formula", joinedFormulas);
                }

                parameters.Add("Mode", _vm.Options.Mode.UsageName);

                // The HashSet keeps sources distinct. Example: formula A with sources X and Y plus
                // B with Y yields X and Y once each, in no guaranteed order.
                var sources = new HashSet<string>();
                var isScreeningDescending = _vm.Options.Mode.IsScreening;
                foreach (var name in formulaNames)
                {
                    if (FormulaFactory.IsFormulaInCache(name, isScreeningDescending))
                    {
                        var formula = FormulaFactory.GetFormula(name, isScreeningDescending, false);
                        if (formula.Sources != null)
                        {
                            foreach (var source in formula.Sources)
                            {
                                if (!sources.Contains(source))
                                    sources.Add(source);
                            }
                        }
                    }
                }
                if (sources.Count > 0)
                {
                    var joinedSources = string.Join(",", sources.ToArray());
                    parameters.Add("Source", joinedSources);
                }

                return parameters;
            }
        }
    }
}
