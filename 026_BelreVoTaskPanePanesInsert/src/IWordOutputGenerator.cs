/*
 * Adds building Word output text from identifiers, formulas and options to the shared
 * output-possible check.
 */
using BelreVo.TaskPane.Lib.Word;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert
{
	public interface IWordOutputGenerator : IOutputGenerator
	{
		WordOutputText GenerateWordOutput(IIdentifierProvider identifierProvider, IFormulaProvider formulaProvider, OptionsViewModel optionsViewModel);
	}
}
