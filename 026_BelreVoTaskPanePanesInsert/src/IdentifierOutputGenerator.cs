/*
 * Turns the identifier provider's IDs into an Excel output range, flips the range when the options
 * ask for a vertical layout, and returns null when there are no identifiers; the formula provider
 * plays no part.
 */
using System.Linq;
using BelreVo.TaskPane.Lib.Excel;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert
{
    class IdentifierOutputGenerator : IExcelOutputGenerator
    {
        public IExcelOutputRange GenerateExcelOutput(IIdentifierProvider identifierProvider,
                                                     IFormulaProvider formulaProvider,
                                                     OptionsViewModel optionsViewModel)
        {
            if (!CanOutput(identifierProvider, formulaProvider, out var message))
            {
                return null;
            }

            // IDs are taken in provider order and put into an object array for the output area.
            var data = identifierProvider.Identifiers.Select<IdentifierViewModel, object>(ivm => ivm.ID).ToArray();

            IExcelOutputRange excelOutputRange = new ExcelOutputRange(new ExcelOutputArea(0, 0, 1, data.Count(), data));
            if (optionsViewModel.VerticalLayout)
            {
                excelOutputRange.Flip();
            }

            return excelOutputRange;
        }

        public bool CanOutput(IIdentifierProvider identifierProvider, IFormulaProvider formulaProvider, out string message)
        {
            message = "";
            // The message is always empty; whether output happens depends only on HasIdentifiers.
            return identifierProvider.HasIdentifiers;
        }
    }
}
