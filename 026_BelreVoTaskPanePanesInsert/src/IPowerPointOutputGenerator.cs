/*
 * Adds building PowerPoint output text from identifiers, formulas and options to the shared
 * output-possible check.
 */
using BelreVo.TaskPane.Lib.PowerPoint;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert
{
	public interface IPowerPointOutputGenerator : IOutputGenerator
	{
		PowerPointOutputText GeneratePowerPointOutput(IIdentifierProvider identifierProvider, IFormulaProvider formulaProvider, OptionsViewModel optionsViewModel);
	}
}
