/*
 * Exposes generated query output lines plus flags for validity, single-code content, selection
 * formulas and whether output exists.
 */
using System.Collections.Generic;

namespace BelreVo.TaskPane.Panes.Insert
{
	public interface IFormulaProvider
	{
		List<string> FqlOutput { get; }
		bool RequiresIdentifiers();
		bool ContainsSingleCode { get; }
		bool IsValid { get; }
		bool ContainsOutput { get; }
		bool OutputContainsSelectFormula { get; }
	}
}
