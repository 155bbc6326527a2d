/*
 * Adds building an Excel output range from identifiers, formulas and options to the shared
 * output-possible check.
 */
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert
{
	public interface IExcelOutputGenerator : IOutputGenerator
	{
		IExcelOutputRange GenerateExcelOutput(IIdentifierProvider identifierProvider, IFormulaProvider formulaProvider, OptionsViewModel optionsViewModel);
	}
}
