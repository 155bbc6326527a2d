/*
 * Active-field insert mode for PowerPoint that turns the workspace into one PowerPointOutputText.
 * Identifier, value, formatting and direction are filled only when there is exactly one FQL
 * output.
 */
using BelreVo.TaskPane.Lib.PowerPoint;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.TaskPane.FuelService.Services;

namespace BelreVo.TaskPane.Panes.Insert
{
    public class PowerPointActiveFieldMode : ActiveFieldMode, IPowerPointOutputGenerator
    {
        public override FormulaListServiceArgs.InsertModeEnum FormulaListMode => FormulaListServiceArgs.InsertModeEnum.ActiveField;

        public PowerPointOutputText GeneratePowerPointOutput(IIdentifierProvider identifierProvider, IFormulaProvider formulaProvider,
            OptionsViewModel optionsViewModel)
        {
            string identifier = "";
            string value = "";
            string formatting = "";
            string direction = "";

            // With zero or several FQL outputs, all four parts stay empty strings.
            if (formulaProvider.FqlOutput.Count == 1)
            {
                value = formulaProvider.FqlOutput[0] + GetNaSuffix(optionsViewModel.NaType);

                if (formulaProvider.RequiresIdentifiers() && identifierProvider.HasIdentifiers)
                    identifier = identifierProvider.Identifiers[0].Output;
                // Only the first identifier is used, and its double quotes are removed.
                identifier = identifier.Replace("\"", "");

                formatting = GetFormatString(optionsViewModel.FormatString);
                // Any orientation other than Vertical gives "horizontal".
                direction = (optionsViewModel.Orientation == OutputFormula.OrientationType.Vertical) ? "vertical" : "horizontal";
            }

            return new PowerPointOutputText(identifier, value, formatting, direction);
        }
    }
}
