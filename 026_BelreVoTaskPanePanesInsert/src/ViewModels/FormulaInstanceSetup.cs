using System;
using System.Linq;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    /// <summary>
    /// A helper static class that contains methods related to the initialization of a formula instance.
    /// </summary>
    public static class FormulaInstanceSetup
    {
        /// <summary>
        /// Takes the output of the fuel service parsing, and uses it to populate the arguments of a FormulaInstanceViewModel.
        /// Can be used for converting existing Excel-based formulas into our UI formula.
        /// </summary>
        /// <param name="formulaInstanceViewModel">The destination for the populated values.</param>
        /// <param name="fqlFormula">The source for the values.</param>
        public static bool PopulateArguments(FormulaInstanceViewModel formulaInstanceViewModel, FqlFormula fqlFormula)
        {
            try
            {
                // Returns false on an invalid formula, on any failed step, or on an exception,
                // which is logged; true means the arguments were set and the rebuilt output
                // matches the input, or that comparison was skipped.
                TPLogger.Debug("Populating arguments for " + formulaInstanceViewModel.Definition.Name + " to become " + fqlFormula.ExcelFql);

                if (!fqlFormula.IsValid)
                {
                    return false;
                }

                // Resets to default values first, so arguments the parsed formula does not mention
                // keep their defaults rather than earlier values.
                formulaInstanceViewModel.UseDefaultArguments();

                // Some definitions require more args to be shown than are specified in the XML, so we need to create a few more:
                int argCountDifferential = fqlFormula.ArgumentList.Count - formulaInstanceViewModel.OutputArguments.Count;
                // For example, 7 parsed arguments against 5 output arguments adds 2. A zero or
                // negative difference adds nothing, and surplus output arguments keep their
                // defaults.
                if (argCountDifferential > 0)
                {
                    formulaInstanceViewModel.AddExtraArguments(argCountDifferential);
                    // Created them after we loaded the values (because the extra args might interfere with arguments below), so we need to set up master/dependant listeners
                    formulaInstanceViewModel.SetupArgumentListeners();
                }

                // With no commands given, the default is to set all values and lock, so every
                // parsed formula still gets its arguments applied.
                if (fqlFormula.CommandList.Count == 0)
                {
                    fqlFormula.CommandList.Add(new FuelService.Models.FormulaCommand() { Action = "SetArgValuesAndLock" });
                }

                foreach (var formulaCommand in fqlFormula.CommandList)
                {
                    // Commands run in list order, so a later SetOneArgValue can override a value
                    // set by an earlier bulk command.
                    if (formulaCommand.Action == "SetArgValuesAndLock")
                    {
                        if (!SetValuesIntoArguments(formulaInstanceViewModel, fqlFormula, shouldLockAndClearValues: true))
                        {
                            return false;
                        }
                    }
                    else if (formulaCommand.Action == "SetArgValuesWithoutLocking")
                    {
                        if (!SetValuesIntoArguments(formulaInstanceViewModel, fqlFormula, shouldLockAndClearValues: false))
                        {
                            return false;
                        }
                    }
                    else if (formulaCommand.Action == "SetOneArgValue")
                    {
                        formulaInstanceViewModel.SetArgumentValue(formulaCommand.ArgumentID, formulaCommand.Value);
                    }
                    else
                    {
                        TPLogger.Warn("Unknown formulaCommand.Action: " + formulaCommand.Action);
                    }
                }
                
                // Once all the arguments are populated, note the Attribute and display value:
                formulaInstanceViewModel.Attribute = fqlFormula.Attribute;
                formulaInstanceViewModel.DisplayedOutputValue = fqlFormula.ExcelFql;

                // Attribute and the displayed value are assigned before the comparison, so they
                // remain set even when this returns false.
                return DoesCurrentOutputMatchInput(formulaInstanceViewModel, fqlFormula);
            }
            catch (Exception exc)
            {
                TPLogger.Error(exc);
                return false;
            }
        }

        /// <summary>
        /// Pairs each parsed argument with the next visible output argument, in order. Returns
        /// false when visible output arguments run out before the parsed arguments do.
        /// </summary>
        private static bool SetValuesIntoArguments(FormulaInstanceViewModel formulaInstanceViewModel, FqlFormula fqlFormula, bool shouldLockAndClearValues)
        {
            // We iterate through *both* argument lists, because we know that there's a 1-to-1 match (and some output arguments are, by definition, disabled)
            int outputArgIndex = 0;
            foreach (var extractedArg in fqlFormula.ArgumentList)
            {
                // Skip past any non-visible (output-only) output arguments
                while (outputArgIndex < formulaInstanceViewModel.OutputArguments.Count && !formulaInstanceViewModel.OutputArguments[outputArgIndex].IsVisible)
                {
                    if (shouldLockAndClearValues)
                    {
                        // Hidden arguments are skipped but still held, so master processing cannot
                        // overwrite them before dispatch loads.
                        formulaInstanceViewModel.OutputArguments[outputArgIndex].PreventMasterProcessingUntilDispatchLoaded();
                    }
                    outputArgIndex++;
                }
                if (outputArgIndex >= formulaInstanceViewModel.OutputArguments.Count)
                {
                    return false;
                }

                var outputArg = formulaInstanceViewModel.OutputArguments[outputArgIndex];

                if (shouldLockAndClearValues)
                {
                    // We need to unlock the value selection when we have a value that has never otherwise been set.
                    // This is necessary because any *other* unlocking prematurely releases the lock anyway, and can't be deferred.
                    outputArg.IsEnabled = true;
                }

                if (extractedArg.Type == ReferenceableArgument.ArgumentType.Value)
                {
                    bool foundMatchInInputList = false;
                    // When locking, an argument with a master is not matched against its list,
                    // since that list depends on the master; the raw value is assigned instead.
                    if (!shouldLockAndClearValues || !outputArg.HasMaster)
                    {
                        foundMatchInInputList = outputArg.SelectByOutputValue(extractedArg.UIValue);
                    }
                    // When no list entry matches, the raw UI value is still kept, so values that
                    // are not in the list are never lost.
                    if (!foundMatchInInputList)
                    {
                        outputArg.CurrentValue = extractedArg.UIValue;
                    }

                    if (shouldLockAndClearValues && outputArg.HasMaster)
                    {
                        // The filtered list of a dependant argument is emptied so that it is
                        // reloaded from the master instead of using stale entries.
                        outputArg.FilteredValues.Clear();
                    }
                }
                else if (extractedArg.Type == ReferenceableArgument.ArgumentType.Reference)
                {
                    // A cell reference is kept as its full expression and enabled, so it can be
                    // edited.
                    outputArg.IsEnabled = true;
                    outputArg.CurrentValue = extractedArg.FullArgumentExpression;
                }
                else if (extractedArg.Type == ReferenceableArgument.ArgumentType.TextWithReference)
                {
                    outputArg.IsEnabled = true;
                    outputArg.CurrentValue = extractedArg.FullArgumentExpression;
                    // Text that contains a reference is locked, because the list cannot reproduce
                    // it.
                    outputArg.Locked = true;
                }

                if (shouldLockAndClearValues)
                {
                    outputArg.PreventMasterProcessingUntilDispatchLoaded();
                }

                // Advances past the argument just filled, so each output argument takes at most
                // one parsed value.
                outputArgIndex++;
            }

            if (shouldLockAndClearValues)
            {
                foreach (ArgumentInstanceViewModel displayOnlyArgument in formulaInstanceViewModel.DisplayOnlyArguments)
                {
                    // Display-only arguments are cleared and held, so values from the previous
                    // formula cannot be shown for this one.
                    displayOnlyArgument.CurrentValue = "";
                    displayOnlyArgument.PreventMasterProcessingUntilDispatchLoaded();
                }
            }

            return true;
        }

        /// <summary>
        /// This method provides a sanity check to make sure that when we populate & generate a formula 
        /// that it generates the same formula from which we started.  This catches errors 
        /// if the arg parsing has an error.  Note that to avoid (erroneous) failures from minor whitespace differences,
        /// we trim off any quotes on the start or end, and otherwise compare case-insensitively to confirm equality.
        /// </summary>
        /// <param name="formulaInstanceViewModel"></param>
        /// <param name="inputFormula"></param>
        /// <returns></returns>
        private static bool DoesCurrentOutputMatchInput(FormulaInstanceViewModel formulaInstanceViewModel, FqlFormula inputFormula)
        {
            if (!inputFormula.ShouldCompareOutputToInput)
            {
                return true;
            }

            string inputFormulaText = inputFormula.ExcelFql.Trim('"');  // Remove any " from the beginning or end, since breaks formulas anyway
            string thisFormulaFqlOutput = formulaInstanceViewModel.FqlOutput;
            // A blank side counts as a match, with a warning, so that an empty output alone does
            // not reject the formula.
            if (string.IsNullOrEmpty(inputFormulaText) || string.IsNullOrEmpty(thisFormulaFqlOutput))
            {
                TPLogger.Warn("Either input or output is blank.");
                return true;
            }
            if (inputFormulaText.Equals(thisFormulaFqlOutput, StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }

            // The FQL service may send "()" for optional arguments, so these are ignored in the comparison.
            inputFormulaText = inputFormulaText.Replace("()", "");
            thisFormulaFqlOutput = thisFormulaFqlOutput.Replace("()", "");
            if (inputFormulaText.Equals(thisFormulaFqlOutput, StringComparison.OrdinalIgnoreCase))
            {
                return true;
            }


            TPLogger.Error("FQL input string from Excel does not match predicted output");
            TPLogger.Debug("    --> Input : " + inputFormulaText);
            TPLogger.Debug("    --> Output: " + thisFormulaFqlOutput);
            return false;
        }
    }
}
