/*
 * Base check shared by every output target: reports whether output is possible, with a message.
 */
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert
{
	public interface IOutputGenerator
	{
		bool CanOutput(IIdentifierProvider identifierProvider, IFormulaProvider formulaProvider, out string message);
	}
}
