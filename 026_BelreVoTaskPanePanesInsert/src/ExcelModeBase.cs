using BelreVo.TaskPane.Lib.Excel;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert
{
   /// <summary>
   /// Base Class for all modes that produce excel output.
   /// </summary>
   /// <seealso cref="ModeBase" />
   /// <seealso cref="IExcelOutputGenerator" />
   public abstract class ExcelModeBase : ModeBase, IExcelOutputGenerator
   {
      /// <inheritdoc/>
      public abstract IExcelOutputRange GenerateExcelOutput(IIdentifierProvider identifierProvider, IFormulaProvider formulaProvider, OptionsViewModel optionsViewModel);
   }
}
