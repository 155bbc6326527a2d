/*
 * Supplies the Word side of the active field mode and a Word preview manager. GenerateWordOutput
 * packs an identifier, the FQL with its NA suffix and a format into a WordOutputText. The preview
 * manager does nothing and reports no visible preview.
 */
namespace BelreVo.TaskPane.Panes.Insert
{
	using BelreVo.TaskPane.Lib;
	using BelreVo.TaskPane.Lib.Word;
	using BelreVo.TaskPane.Panes.Insert.ViewModels;

	/// <summary>
	/// The word specific version of a mode
	/// </summary>
	public class WordActiveFieldMode : ActiveFieldMode, IWordOutputGenerator
	{
		public override TaskPane.FuelService.Services.FormulaListServiceArgs.InsertModeEnum FormulaListMode
		{
			get { return TaskPane.FuelService.Services.FormulaListServiceArgs.InsertModeEnum.ExcelActiveField; }
		}

		public WordOutputText GenerateWordOutput(IIdentifierProvider identifierProvider, IFormulaProvider formulaProvider, OptionsViewModel optionsViewModel)
		{
			var identifier = string.Empty;
			var fql = string.Empty;
			var format = string.Empty;

			// Only a single FQL output is used; with none or several, all three values stay empty.
			// For "PX_LAST" with Blank NA, the FQL becomes "PX_LAST B".
			if (formulaProvider.FqlOutput.Count == 1)
			{
				fql = formulaProvider.FqlOutput[0] + GetNaSuffix(optionsViewModel.NaType);
				if (formulaProvider.RequiresIdentifiers() && identifierProvider.HasIdentifiers)
				{
					identifier = identifierProvider.Identifiers[0].Output;
				}

				// Quotes are stripped from the identifier as GetPrefixAndSuffix does.
				identifier = identifier.Replace("\"", "");

				// The General format becomes an empty string.
				format = GetFormatString(optionsViewModel.FormatString);
			}

			return new WordOutputText(identifier, fql, format);
		}
	}

	public class WordPreviewManager : PreviewManagerBase
	{
		public override void UpdatePreview(InsertControlViewModelBase vm)
		{
			// no-op
		}

		public override void ClearPreview()
		{
			// no-op
		}

		public override bool IsVisiblePreviewType
		{
			get { return false; }
		}
	}
}
