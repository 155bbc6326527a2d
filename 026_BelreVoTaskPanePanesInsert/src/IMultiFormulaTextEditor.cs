/*
 * Extends the single editor to a set of editors addressed by index, with per-editor and list-wide
 * text, code and contents accessors.
 */
using System.Collections.Generic;

namespace BelreVo.TaskPane.Panes.Insert
{
	public interface IMultiFormulaTextEditor : IFormulaTextEditor
	{
		void Reset(int count);
		int Count { get; }
		void ReplaceSelectedFormulas(int editorIndex, int index, string text);
		void SetText(List<string> text);
		void SetFqlCode(int editorIndex, string text);
		void SetFqlCode(List<string> text);
		List<string> FullTexts { get; }
		List<string> FqlTexts { get; }
		List<FqlCodeGroup> AllContents { get; }
	}
}
