using BelreVo.TaskPane.Lib.Word;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// Base Class for modes that output to Word.
    /// </summary>
    /// <seealso cref="ModeBase" />
    /// <seealso cref="IWordOutputGenerator" />
    public abstract class WordModeBase : ModeBase, IWordOutputGenerator
    {
        /// <inheritdoc/>
        public abstract WordOutputText GenerateWordOutput(IIdentifierProvider identifierProvider, IFormulaProvider formulaProvider, OptionsViewModel optionsViewModel);
    }
}
