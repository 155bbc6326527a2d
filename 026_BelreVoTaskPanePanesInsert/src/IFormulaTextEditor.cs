/*
 * Contract for a disposable formula editor over WPF text ranges. Callers inject a code parser and
 * the escaping and screening modes through write-only setters. They read back the parsed contents,
 * selection and text, and edit through selection, replacement, insertion and undo/redo operations.
 * Three events report selection, output and preview-queue changes. The alias at the top lets
 * ReplaceText take a plain string-to-string dictionary as well as an ordered list of pairs.
 */
using KeyValueDict = System.Collections.Generic.Dictionary<string, string>;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using System;
using System.Collections.Generic;
using System.Windows.Documents;

namespace BelreVo.TaskPane.Panes.Insert
{
	public interface IFormulaTextEditor : IDisposable
	{
		/// <summary>
		/// Write-only: the editor can be handed a parser but never asked for it, and IsLocked is
		/// likewise set-only.
		/// </summary>
		ICodeParser Parser { set; }
		bool IsExcelEscaped { set; }
		bool IsScreening { set; }

		FqlCodeGroup Contents { get; }
		FormulaSelection Selection { get; }
		bool IsSingleCode { get; }
		bool IsSingleSelection { get; }
		List<FqlCodeBlock> AllCodes { get; }
		List<FqlCodeBlock> AllSelection { get; }
		void SelectDefaultCode(List<string> skipOnEditCodes);

		bool IsValid { get; }
		bool IsValidFql { get; }
		string FullText { get; }
		string FqlText { get; }
		void SelectFqlCode(FqlCodeBlock fqlCodeBlock);
		void SelectFqlCodeText(FqlCodeBlock fqlCodeBlock, string text);
		void SelectFqlPortion();
		void SelectText(TextRange text);
		void ReplaceSelectedFormulas(int index, string text);
		void ReplaceSelectedText(string text);
		void ClearSelectedText();
		void InsertFormula(string text);
		void SetText(string text);
		void SetPrefixSuffix(string prefix, string suffix);
		void SetFqlCode(string text);
		bool ReplaceText(KeyValueDict replacementDictionary);
		bool ReplaceText(List<Tuple<string, string>> replacementList);
		void AppendOperator(string op);
		event EventHandler<FqlCodeSelectEventArgs> SelectionChanged;
		event EventHandler OutputChanged;
		event EventHandler<IsPreviewQueuedEventArgs> PreviewQueuedChanged;


		void Undo();
		void Redo();



		void PrepareForWrap();
		void ResetUndoStack();
		void SetFocus();

		bool IsLocked { set; }

		void ResetLogging();
	}
}
