using System;
using System.Collections.Generic;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Widgets
{
    /// <summary>
    /// Start-up settings a host passes to WidgetController, which reads them once in its
    /// constructor; changing a property afterwards has no effect except where a setter on the
    /// controller is called.
    /// </summary>
    public class Options
    {
        /// <summary>
        /// Supplies values for the names in ExternalArguments; it is handed to the workspace view
        /// model and is null unless the host sets it.
        /// </summary>
        public Func<Dictionary<string, string>> GetExternalArgsMap;

        /// <summary>
        /// Defaults leave every optional feature off, the mode on FQL, the formula list in List
        /// display and no favorites selected.
        /// </summary>
        public Options()
        {
            AppName = "";

            // This property has a private setter, so it stays false for every host, and the
            // controller then always disables Excel interaction.
            IsExcelInteractionEnabled = false;

            // External args
            IsRealTimeLibraryAlwaysEnabled = false;
            // The controller converts this with SetMode, which handles only Fql and Screening.
            StartMode = WidgetController.Mode.Fql;
            StartBelreVoRecommended = false;
            IsPrefixAndSuffixHiddenInSimpleModes = false;
            IsLocalDateFormatShownForDateArguments = false;
            // An empty list rather than null, so the controller can hand it to FormulaFactory
            // without a null check.
            ExternalArguments = new List<string>();
            IsMergeDatesEnabled = false;
            IsTypeIncludedWithIdentifiers = false;
            FormulaListDisplayStartMode = WidgetController.FormulaListDisplayMode.List;
            IsMultiDataItemSelectionAllowed = false;
            // None makes the controller clear all favorite filters; Personal or Client sets only
            // that one filter.
            StartFavorites = WidgetController.Favorites.None;
            ShowQuickReportSaveOptions = false;
            IsUseCustomFormulaDefinitionEnabled = false;
            IsRetainCustomFormulaDefinitionOnSaveEnabled = false;
            // Null means no warning dialog is shown for custom formulas of a non time series
            // output type.
            CustomFormulaWarningMessage = null;
            // Null means no warning dialog is shown when arguments are left blank.
            PoundArgumentWarningMessage = null;
            IsSavingCustomFqlCodesDisabled = false;
        }


        public string AppName { get; set; }


        /// <summary>
        /// The mode the taskpane will be set to initially.
        /// </summary>
        public WidgetController.Mode StartMode { get; set; }


        /// <summary>
        /// If true, the checkbox (button) for "BelreVo Recommended" is checked initially.
        /// </summary>
        public bool StartBelreVoRecommended { get; set; }


        /// <summary>
        /// When false, interaction with Excel (such as cell referencing) is disabled.
        /// </summary>
        public bool IsExcelInteractionEnabled { get; private set; }


        /// <summary>
        /// Set to true by external sources to enable real-time for FQL formulas and identifiers.
        /// </summary>
        public bool IsRealTimeLibraryAlwaysEnabled { get; set; }


        /// <summary>
        /// Set to true by external sources to make the Formula's Prefix and suffix not
        /// appear on the screen.
        /// </summary>
        public bool IsPrefixAndSuffixHiddenInSimpleModes { get; set; }


        /// <summary>
        /// Set to true to show your local date format for date arguments.
        /// </summary>
        public bool IsLocalDateFormatShownForDateArguments { get; set; }


        /// <summary>
        /// The list of extra arguments that you can use in your FQL formulas.
        /// You'll need to give a GetExternalArgsMap function that contains values for the external arguments though.
        /// </summary>
        public List<string> ExternalArguments { get; set; }

        /// <summary>
        /// Merge the start and end date output areas into one link with a colon.
        /// </summary>
        public bool IsMergeDatesEnabled { get; set; }


        /// <summary>
        /// Adds the identifier type to the output identifiers.
        /// </summary>
        public bool IsTypeIncludedWithIdentifiers { get; set; }


        /// <summary>
        /// The Formula list's start display mode.
        /// </summary>
        public WidgetController.FormulaListDisplayMode FormulaListDisplayStartMode { get; set; }


        /// <summary>
        /// Allow the selection of multiple data item identifiers.
        /// </summary>
        public bool IsMultiDataItemSelectionAllowed { get; set; }


        /// <summary>
        /// What checkbox (button) are checked initially for the "My Favorites" field. Only one can be checked initially.
        /// </summary>
        public WidgetController.Favorites StartFavorites { get; set; }

        /// <summary>
        /// Show save options for quick reports.
        /// </summary>
        public bool ShowQuickReportSaveOptions { get; set; }


        /// <summary>
        /// Enable or disable the checkboxes for 'Custom Formula'.
        /// </summary>
        public bool IsUseCustomFormulaDefinitionEnabled { get; set; }


        /// <summary>
        /// Whether to retain the 'Custom Formula' definition on save.
        /// </summary>
        public bool IsRetainCustomFormulaDefinitionOnSaveEnabled { get; set; }

        /// <summary>
        /// Warning message to be displayed when a custom formula definition is being saved and its output type isn't Time Series,
        /// e.g. "Warning! This custom formula definition has an output type of \"Snapshot\"; values may not be consistent. ".
        /// If null, warning dialog is not shown.
        /// </summary>
        public string CustomFormulaWarningMessage { get; set; }

        /// <summary>
        /// Warning message to be displayed when a custom formula definition is being saved and some of its arguments
        /// are not specified.
        /// E.g. "Pound signs (#) will be left if any arguments are left blank, and may cause errors".
        /// If null, warning dialog is not shown.
        /// </summary>
        public string PoundArgumentWarningMessage { get; set; }

        /// <summary>
        /// Enable/disable saving custom FQL codes.
        /// </summary>
        public bool IsSavingCustomFqlCodesDisabled { get; set; }
    }
}
