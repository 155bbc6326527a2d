/*
 * Presents one formula argument definition to the UI as read-only properties over an Argument
 * model. Most properties pass model fields straight through, sometimes under a different name. The
 * rest derive flags by comparing the model's Type string against fixed literals, or combine a
 * model flag with HasLookupDialogInfo. HasLookupDialogInfo asks StandaloneUtilities about the user
 * and checks whether a lookup dialog URL is set. Nothing is cached, so each read reflects the
 * model's current values.
 */
using System;
using System.Collections.Generic;

using BelreVo.TaskPane.FuelService.Models;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Insert.ViewModels
{
    public class ArgumentDefinitionViewModel : ViewModelBase
    {
        private readonly Argument _argument;
        public ArgumentDefinitionViewModel(Argument argument)
        {
            // Substituting an empty Argument for null keeps every getter below from dereferencing
            // null. _argument is readonly, so it stays the same model for the view model's
            // lifetime.
            _argument = argument ?? new Argument();
        }

        public string ID
        {
            get
            {
                return _argument.ID;
            }
        }

        public string ValueCacheKey
        {
            get
            {
                return _argument.ValueCacheKey;
            }
        }
        public string Label
        {
            get
            {
                return _argument.Label;
            }
        }
        public bool AllowCustom
        {
            get
            {
                return _argument.AllowCustom;
            }
        }
        /// <summary>
        /// Type checks use the ordinal, case-sensitive string equality of ==, so a Type of "Date"
        /// would not count as a date.
        /// </summary>
        public bool IsDate
        {
            get
            {
                return _argument.Type == "date";
            }
        }
        public bool IsMultiVariableArg
        {
            get
            {
                return _argument.IsMultiVariableArg;
            }
        }
        public bool AppendAfterParenthesis
        {
            get
            {
                return _argument.AppendAfterParenthesis;
            }
        }
        public bool AppendToFormulaName
        {
            get
            {
                return _argument.AppendToFormulaName;
            }
        }

        public bool IsVariableArg
        {
            get
            {
                return _argument.Type == "variableArg";
            }
        }
        /// <summary>
        /// True only when the model enables the lookup and HasLookupDialogInfo also holds, so a
        /// standalone user without a LookupDialogUrl gets false even if the model flag is set.
        /// </summary>
        public bool HasVariableArgLookup
        {
            get
            {
                return _argument.HasVariableArgLookup && HasLookupDialogInfo;
            }
        }
        public bool HasVariableArgFunction
        {
            get
            {
                return _argument.HasVariableArgFunction;
            }
        }
        public bool HasVariableArgCheckBox
        {
            get
            {
                // Also requires Type "variableArg", so the model's checkbox flag is ignored for
                // any other type.
                return _argument.Type == "variableArg" && _argument.HasVariableArgCheckBox;
            }
        }
        public bool DoNotShowArgWithDefaultValue
        {
            get
            {
                return _argument.DoNotShowArgWithDefaultValue;
            }
        }
        /// <summary>
        /// Covers three types, so date and lookup arguments also report IsEnum; for Type "date",
        /// IsDate and IsEnum are both true.
        /// </summary>
        public bool IsEnum
        {
            get
            {
                return _argument.Type == "enum" || _argument.Type == "date" || _argument.Type == "lookup";
            }
        }

        public bool IsNumeric
        {
            get
            {
                return _argument.Type == "numeric";
            }
        }
        public bool IsLookup
        {
            get
            {
                return _argument.Type == "lookup";
            }
        }
        public bool IsFormula
        {
            get
            {
                return  _argument.Type == "formula";
            }
        }
        public bool IsUnknown
        {
            get
            {
                return _argument.Type == "unknown";
            }
        }
        public bool IsMore
        {
            get
            {
                return _argument.Type == "more";
            }
        }
        /// <summary>
        /// Returns the model's own list instance, so changes made through it show in the model.
        /// </summary>
        public List<EnumValue> Values
        {
            get
            {
                return _argument.Values;
            }
        }
        public string EnabledOn
        {
            get
            {
                return _argument.EnabledOn;
            }
        }
        /// <summary>
        /// True only when EnabledOn is exactly "!*"; any other value, including null, gives false.
        /// </summary>
        public bool AlwaysDisabled
        {
            get
            {
                return _argument.EnabledOn == "!*";
            }
        }
        public string VisibleOn
        {
            get
            {
                return _argument.VisibleOn;
            }
        }
        /// <summary>
        /// True only when VisibleOn is exactly "!*"; null or any other value gives false.
        /// </summary>
        public bool AlwaysInvisible
        {
            get
            {
                return _argument.VisibleOn == "!*";
            }
        }
        public string VariableArgCheckBoxTitle
        {
            get
            {
                return _argument.VariableArgCheckBoxTitle;
            }
        }
        public string VariableArgDelimiterString
        {
            get
            {
                return _argument.VariableArgDelimiterString;
            }
        }
        public string VariableArgSecondaryLabel
        {
            get
            {
                return _argument.VariableArgSecondaryLabel;
            }
        }
        public string VariableArgMultiPromptTitle
        {
            get
            {
                return _argument.VariableArgMultiPromptTitle;
            }
        }
        /// <summary>
        /// Reads the model's ButtonText; whether it is empty picks between the text and image
        /// lookup buttons below.
        /// </summary>
        public string LookupButtonText
        {
            get
            {
                return _argument.ButtonText;
            }
        }
        public int Min
        {
            get
            {
                return _argument.Min;
            }
        }
        public int Max
        {
            get
            {
                return _argument.Max;
            }
        }
        public double Step
        {
            get
            {
                return _argument.Step;
            }
        }
        public int IncrementingOffset
        {
            get
            {
                return _argument.IncrementingOffset;
            }
        }
        public string DefaultValue
        {
            get
            {
                return _argument.DefaultValue;
            }
        }
        public int DefaultIndex
        {
            get
            {
                return _argument.DefaultIndex;
            }
        }
        public bool HasCombo
        {
            get
            {
                return _argument.HasCombo;
            }
        }
        /// <summary>
        /// Exposes the model's CanCellReference under a shorter name.
        /// </summary>
        public bool CanReference
        {
            get
            {
                return _argument.CanCellReference;
            }
        }
        public bool CanSetValueWithSearchKey
        {
            get
            {
                return _argument.CanSetValueWithSearchKey;
            }
        }
        public string TooltipText
        {
            get
            {
                return _argument.TooltipText;
            }
        }
        /// <summary>
        /// Mutually exclusive with IsLookupImageButton. When IsLookup and HasLookupDialogInfo are
        /// both true, a non-empty button text gives the text button and a null or empty one gives
        /// the image button; otherwise both are false.
        /// </summary>
        public bool IsLookupTextButton
        {
            get
            {
                return IsLookup && !String.IsNullOrEmpty(LookupButtonText) && HasLookupDialogInfo;
            }
        }
        public bool IsLookupImageButton
        {
            get
            {
                return IsLookup && String.IsNullOrEmpty(LookupButtonText) && HasLookupDialogInfo;
            }
        }
        public bool CanBeMergedIntoComposite
        {
            get
            {
                return _argument.CanBeMergedIntoComposite;
            }
        }
        public string MergeIntoCompositeKey
        {
            get
            {
                return _argument.MergeIntoCompositeKey;
            }
        }
        /// <summary>
        /// Reads the model's MergeIntoCompositeValueCheck under this longer name.
        /// </summary>
        public bool CanMergeIntoCompositeOnlyWithValueCheck
        {
            get
            {
                return _argument.MergeIntoCompositeValueCheck;
            }
        }
        public string LookupDialogType
        {
            get
            {
                return _argument.LookupDialogType;
            }
        }

        public string LookupDialogUrl
        {
            get
            {
                return _argument.LookupDialogUrl;
            }
        }

        public Dictionary<string, string> LookupDialogOptions
        {
            get
            {
                return _argument.LookupDialogOptions;
            }
        }

        /// <summary>
        /// True whenever StandaloneUtilities.IsStandaloneOfficeUser() returns false; for a
        /// standalone user, true only when LookupDialogUrl is non-null and non-empty.
        /// </summary>
        private bool HasLookupDialogInfo
        {
            get
            {
                return !StandaloneUtilities.IsStandaloneOfficeUser() || !String.IsNullOrEmpty(LookupDialogUrl);
            }
        }
    }
}
