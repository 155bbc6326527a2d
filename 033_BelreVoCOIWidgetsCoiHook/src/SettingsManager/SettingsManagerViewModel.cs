/*
 * Backs the settings manager dialog by wrapping each stored preference in a setting element view
 * model. Each element is built from a display label, a storage location, a default and the shared
 * DialogEvents object. Locations include a user-settings section, an Atlas settings path, an
 * "Excel Link" or "Setup\Office" registry key, an APW registry path, or GET_/SET_ command names
 * for workbook overrides. The binding properties hand these objects to the view as they are, and
 * the constructor fills the Global NA list from the active ActiveFields features. A lazily created
 * CoiDirector COM object is shared by the static RemoveCache path and by
 * AutocompleteActionsOnClosed, which turns the stored BralaFen flag into an enable or disable
 * action after a saved close.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.InteropServices;
using System.Windows.Input;
using BelreVo.COIWidgets.CoiHook.Properties;
using BelreVo.COIWidgets.CoiHook.Settings_Manager.ViewModels;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Atlas.Settings;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Excel;
using OfficePreferences = BelreVo.Utilities.Office.OfficePreferences;
using SettingEvents = BelreVo.COIWidgets.CoiHook.SettingEvents;

namespace BelreVo.COIWidgets.CoiHook.SettingsManager
{
    [SuppressMessage("ReSharper", "RedundantCatchClause")]
    internal class SettingsManagerViewModel : ViewModelBase
    {
        /// <summary>
        /// The same SettingEvents instance is passed to each setting element field below, so they
        /// all report through one object; being static, it is also shared by every instance of this
        /// view model.
        /// </summary>
        public static readonly SettingEvents DialogEvents = new SettingEvents();

        /// <summary>
        /// Created on the first read of Value and reused by every caller afterward. If the ProgID
        /// cannot be resolved or activated, the failure is logged and the Lazy keeps returning null
        /// for the rest of the process, which is why RemoveCache and AutocompleteActionsOnClosed
        /// test for null before using it.
        /// </summary>
        private static readonly System.Lazy<ICoiDirectorInternal> CoiDirectorInternalPtr = new System.Lazy<ICoiDirectorInternal>(() =>
        {
            try
            {
                return (ICoiDirectorInternal)Activator.CreateInstance(Type.GetTypeFromProgID("BelreVo.CoiDirector"));
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Unable to create an instance of CoiDirector", ex);
                return null;
            }
        });

        #region Fields

        private AccessInfoViewModel _accessInfoViewModel;
        /// <summary>
        /// Assigned once in the constructor; which entries it holds depends on the features active
        /// at construction time.
        /// </summary>
        private readonly ObservableCollection<GlobalNaViewModel> _afExcelGlobalNaSettings;
        /// <summary>
        /// Stored under ShowLabelOptions in the shared Office user-settings section; with nothing
        /// stored it falls back to the enum's zero value.
        /// </summary>
        private readonly SettingElementViewModel<OfficePreferences.LabelsTypeEnum> _outputSettingsForLabelOptions =
            new FdsFormulaSettingsElementViewModel<OfficePreferences.LabelsTypeEnum>(Resources.SettingsManagerDialog_ShowLabels,
                "ATLAS_USER_SETTINGS_V1_02_OFFICE", "ShowLabelOptions",
                default(OfficePreferences.LabelsTypeEnum), DialogEvents);
        /// <summary>
        /// Same section as the label option, under NaTypeText, also defaulting to the enum's zero
        /// value.
        /// </summary>
        private readonly SettingElementViewModel<OfficePreferences.NaTypeEnum> _outputSettingsForNaType =
            new FdsFormulaSettingsElementViewModel<OfficePreferences.NaTypeEnum>(Resources.SettingsManagerDialog_WhenDataIsntAvailableShow,
                "ATLAS_USER_SETTINGS_V1_02_OFFICE", "NaTypeText",
                default(OfficePreferences.NaTypeEnum), DialogEvents);
        /// <summary>
        /// Falls back to the string "USD" when the section holds no CurrencyCode value.
        /// </summary>
        private readonly SettingElementViewModel<string> _dataSettingsForIsoCurrencyToUse =
            new FdsFormulaSettingsElementViewModel<string>(Resources.SettingsManagerDialog_IsoCurrencyToUse, "ATLAS_USER_SETTINGS_V1_02_OFFICE",
                "CurrencyCode", "USD", DialogEvents);

        /// <summary>
        /// Workbook-level override for array auto-resize. It is read and written through the
        /// GET_AUTORESIZESETTING and SET_AUTORESIZESETTING command names rather than a stored key,
        /// and it offers the three labels passed last as its choices.
        /// </summary>
        private readonly BelreVo.COIWidgets.CoiHook.Settings_Manager.ViewModels.TernaryWorkbookSettingViewModel
            _autoResizeArrayWorkbookSetting =
                new BelreVo.COIWidgets.CoiHook.Settings_Manager.ViewModels.TernaryWorkbookSettingViewModel(Resources.SettingsManagerDialog_WorkbookOverride,
                    Constants.DefaultTernaryAutoArrayResizing,
                    "GET_AUTORESIZESETTING", "SET_AUTORESIZESETTING", DialogEvents,
                    Resources.SettingsManagerDialog_UseGlobalSetting,
                    Resources.SettingsManagerDialog_ArrayAutoResizeAlwaysOn,
                    Resources.SettingsManagerDialog_ArrayAutoResizeAlwaysOff);


        private readonly SettingElementViewModel<bool> _generalShowProgressMeter = new BinaryRegistryElement(Resources.ProgressMeter, "Excel Link",
            "ShowProgressMeter", true, DialogEvents);

        private readonly SettingElementViewModel<bool> _generalFormulaAuditing =
            new BinaryUserSettingsElementViewModel(Resources.SettingsManagerDialog_Auditing, "GUI_GLOBAL_PREFERENCES_V1_01",
                "FormulaAuditing",
                true, DialogEvents);
        /// <summary>
        /// Global counterpart to the workbook override above; the view shows both, and this one
        /// lives in the Office user-settings section.
        /// </summary>
        private readonly SettingElementViewModel<bool> _autoResizeArraysSetting =
            new BinaryUserSettingsElementViewModel(Resources.SettingsManagerDialog_GlobalSetting, "ATLAS_USER_SETTINGS_V1_02_OFFICE",
                "ALVATECResizeArrays_UserPref", true, DialogEvents);
        private readonly SettingElementViewModel<bool> _overwriteProtectionSetting =
            new BinaryUserSettingsElementViewModel(Resources.SettingsManagerDialog_OverwriteProtectionOption, "ATLAS_USER_SETTINGS_V1_02_OFFICE",
                "ALVATECOverwriteProtection_UserPref", true, DialogEvents);
        /// <summary>
        /// Groups two elements of different storage kinds into one list for the view; the second
        /// also names a SET_NOWHANDLING command in addition to its Excel Link registry value.
        /// </summary>
        private readonly IEnumerable<SettingElementViewModel<bool>> _alvatecCodesVolatileSettings = new List<SettingElementViewModel<bool>>()
        {
            new BinaryRegistryElement(Resources.SettingsManagerDialog_VolatileCodeOption, "Excel Link",
                "VolatileCodeCheck", true, DialogEvents),
            new LeoBoolSettingViewModel(Resources.SettingsManagerDialog_NowHandlingOption, "Excel Link",
                "NowHandlingEnabled", true, "SET_NOWHANDLING", DialogEvents)
        };
        private readonly SettingElementViewModel<bool> _alvatecCodesDeactivationTooltipsSetting = new BinaryRegistryElement(Resources.SettingsManagerDialog_fdsCodesDeactivationOption, "Excel Link", "DeactivationTooltips", false, DialogEvents);
        private readonly SettingElementViewModel<bool> _alvatecCodesAutoRecalcSetting =
            new LeoBoolSettingViewModel(Resources.SettingsManagerDialog_AutoRecalcOption, "Excel Link",
                "AutoRecalc", false, "SET_AUTOCALC", DialogEvents);

        private readonly SettingElementViewModel<bool> _filterSaverGlobalSetting =
           new BinaryRegistryElement(Resources.SettingsManagerDialog_GlobalSetting, "Excel Link",
               "=alvatecFilterSaver", false, DialogEvents);

        /// <summary>
        /// Filter-saver override with its own GET_/SET_ command names. Its default and its three
        /// option labels are the same values passed to the auto-resize override above.
        /// </summary>
        private readonly BelreVo.COIWidgets.CoiHook.Settings_Manager.ViewModels.TernaryWorkbookSettingViewModel
            _filterSaverWorkbookSetting =
                new BelreVo.COIWidgets.CoiHook.Settings_Manager.ViewModels.TernaryWorkbookSettingViewModel(Resources.SettingsManagerDialog_WorkbookOverride,
                    Constants.DefaultTernaryAutoArrayResizing,
                    "GET_FILTERSAVERWORKBOOKSETTING", "SET_FILTERSAVERWORKBOOKSETTING", DialogEvents,
                    Resources.SettingsManagerDialog_UseGlobalSetting,
                    Resources.SettingsManagerDialog_ArrayAutoResizeAlwaysOn,
                    Resources.SettingsManagerDialog_ArrayAutoResizeAlwaysOff);

        /// <summary>
        /// Each entry is addressed by one full APW registry path instead of a key plus a separate
        /// value name; three default to on and two to off.
        /// </summary>
        private readonly IEnumerable<SettingElementViewModel<bool>> _afGeneralExcelSettings =
            new List<SettingElementViewModel<bool>>()
            {
                new ApwBoolRegistryElementViewModel(Resources.SettingsManagerDialog_ChildTrackingOption,
                    "APW\\apwSettings\\Excel\\ExcelChildTracking", true, DialogEvents),
                new ApwBoolRegistryElementViewModel(Resources.SettingsManagerDialog_OverwriteProtectionOption,
                    "APW\\apwSettings\\Excel\\ExcelOverwriteProtection", true, DialogEvents),
                new ApwBoolRegistryElementViewModel(Resources.SettingsManagerDialog_ShowFormulaInDataViewOption,
                    "APW\\apwSettings\\Excel\\ExcelDisplayRequestCode", true, DialogEvents),
                new ApwBoolRegistryElementViewModel(Resources.SettingsManagerDialog_AutoApplyFormatting,
                    "APW\\apwSettings\\Excel\\ExcelApplyParentFormatting", false, DialogEvents),
                new ApwBoolRegistryElementViewModel(Resources.SettingsManagerDialog_RunAutoOpenMacro,
                    "APW\\apwSettings\\Excel\\ExcelRunAutoOpenMacro", false, DialogEvents),
            };

        private readonly IEnumerable<SettingElementViewModel<bool>> _agAllApplicationsSettings =
            new List<SettingElementViewModel<bool>>()
            {
                new ApwBoolRegistryElementViewModel(Resources.SettingsManagerDialog_RetainFormatsOnEdit,
                    "APW\\apwSettings\\Charting\\ChartApplyUserStyle", true, DialogEvents),
                new ApwBoolRegistryElementViewModel(Resources.SettingsManagerDialog_ApplyStyleOnEdit,
                    "APW\\apwSettings\\Charting\\ChartApplyClientStyleFromDisk", true, DialogEvents),
            };

        /// <summary>
        /// Stored through Atlas settings under OfficeSettings and, unlike the other elements,
        /// carries its own tooltip resource.
        /// </summary>
        private readonly IEnumerable<SettingElementViewModel<bool>> _agUnicodeSettings =
            new List<SettingElementViewModel<bool>>()
            {
                new BinaryAtlasSettingsElementViewModel(Resources.SettingsManagerDialog_EnableAgUnicode,
                    "OfficeSettings", "EnableAgUnicode", false, DialogEvents,
                    Resources.SettingsManagerDialog_EnableAgUnicodeToolTip),
            };

        private readonly IEnumerable<SettingElementViewModel<bool>> _agWordSettings = new List<SettingElementViewModel<bool>>()
        {
            new ApwBoolRegistryElementViewModel(Resources.SettingsManagerDialog_InsertChartInlineWithText,
                "APW\\apwSettings\\Word\\ChartInsertInline",
                true, DialogEvents),
        };

        private readonly IEnumerable<SettingElementViewModel<bool>> _agPowerPointSettings =
            new List<SettingElementViewModel<bool>>()
            {
                new ApwBoolRegistryElementViewModel(Resources.SettingsManagerDialog_RemoveSelectedObjOnInsert,
                    "APW\\apwSettings\\PowerPoint\\RemoveSelectedObjOnInsert",
                    false,
                    DialogEvents)
            };

        private readonly IEnumerable<SettingElementViewModel<bool>> _rmWordSettings = new List<SettingElementViewModel<bool>>()
        {
            new ApwBoolRegistryElementViewModel(Resources.SettingsManagerDialog_WordMergeRefsByDefault,
                "APW\\apwSettings\\Word\\WordMergeRefsByDefault", false, DialogEvents)
        };
        private readonly SettingElementViewModel<bool> _ddAutoSaveSetting = new BinaryRegistryElement(Resources.SettingsManagerDialog_DdAutoSave, "Excel Link", "AutoSave", true, DialogEvents);

        private readonly SettingElementViewModel<bool> _ddWantTickerlessPromptSetting =
            new BinaryUserSettingsElementViewModel(Resources.SettingsManagerDialog_DdTickerlessTemplateLabel,
                "GUI_GLOBAL_PREFERENCES_V1_01", "DownloadTickerPrompt", true, DialogEvents);

        /// <summary>
        /// One element per Office application, all under Setup\Office with the application name as
        /// the value name, and all defaulting to on.
        /// </summary>
        private readonly IEnumerable<SettingElementViewModel<bool>> _addinsList = new List<SettingElementViewModel<bool>>()
        {
            new BinaryRegistryElement(Resources.ExcelAltShortcut, "Setup\\Office", "Excel", true, DialogEvents),
            new BinaryRegistryElement(Resources.WordAltShortcut, "Setup\\Office", "Word", true, DialogEvents),
            new BinaryRegistryElement(Resources.PowerPointAltShortcut, "Setup\\Office", "PowerPoint", true, DialogEvents),
            new BinaryRegistryElement(Resources.OutlookAltShortcut, "Setup\\Office", "Outlook", true, DialogEvents),
            new BinaryRegistryElement(Resources.OneNoteAltShortcut, "Setup\\Office", "OneNote", true, DialogEvents)
        };

        /// <summary>
        /// Stored at OfficeSettings/BralaFen with the name Enable, the same location
        /// AutocompleteActionsOnClosed reads back after a saved close.
        /// </summary>
        private readonly BinaryAtlasSettingsElementViewModel _bralaFenEnabledSetting =
            new BinaryAtlasSettingsElementViewModel(Resources.SettingsManagerDialog_BralaFenContent,
                "OfficeSettings/BralaFen", "Enable", false, DialogEvents);

        #endregion

        #region Binding Properties

        public AccessInfoViewModel AccessInfoViewModel
        {
            get
            {
                // Created on first read. Reading ShowBralaFenSection also constructs
                // the admin service wrapper.
                return _accessInfoViewModel ?? (_accessInfoViewModel = new AccessInfoViewModel(
                           new FdsAdminServiceWrapper(new BelreVo.Platform.DataServices.AlvatecAdminService())));
            }
        }


        public SettingElementViewModel<OfficePreferences.LabelsTypeEnum> OutputSettingsForLabelOptions =>
            _outputSettingsForLabelOptions;

        public SettingElementViewModel<OfficePreferences.NaTypeEnum> OutputSettingsForNaType => _outputSettingsForNaType;

        public SettingElementViewModel<string> DataSettingsForIsoCurrencyToUse => _dataSettingsForIsoCurrencyToUse;


        public SettingElementViewModel<bool> GeneralShowProgressMeter => _generalShowProgressMeter;

        public SettingElementViewModel<bool> GeneralFormulaAuditing => _generalFormulaAuditing;

        public IEnumerable<SettingElementViewModel<bool>> AlvatecCodesVolatileSettings =>
            _alvatecCodesVolatileSettings;

        public SettingElementViewModel<bool> AlvatecCodesDeactivationTooltipsSetting => _alvatecCodesDeactivationTooltipsSetting;
        public SettingElementViewModel<bool> AlvatecCodesAutoRecalcSetting => _alvatecCodesAutoRecalcSetting;

        public SettingElementViewModel<bool> AutoResizeArraysSetting => _autoResizeArraysSetting;

        public BelreVo.COIWidgets.CoiHook.Settings_Manager.ViewModels.TernaryWorkbookSettingViewModel
            AutoResizeArrayWorkbookSettings => _autoResizeArrayWorkbookSetting;

        public SettingElementViewModel<bool> OverwriteProtectionSetting => _overwriteProtectionSetting;

        public SettingElementViewModel<bool> FilterSaverGlobalSetting => _filterSaverGlobalSetting;

        public BelreVo.COIWidgets.CoiHook.Settings_Manager.ViewModels.TernaryWorkbookSettingViewModel
            FilterSaverWorkbookSettings => _filterSaverWorkbookSetting;

        public BinaryAtlasSettingsElementViewModel BralaFenEnableSetting => _bralaFenEnabledSetting;

        public IEnumerable<SettingElementViewModel<bool>> AfGeneralExcelSettings => _afGeneralExcelSettings;

        public IEnumerable<GlobalNaViewModel> AfExcelGlobalNaSettings => _afExcelGlobalNaSettings;

        public IEnumerable<SettingElementViewModel<bool>> AgAllApplicationsSettings => _agAllApplicationsSettings;

        public IEnumerable<SettingElementViewModel<bool>> AgWordSettings => _agWordSettings;

        public IEnumerable<SettingElementViewModel<bool>> AgPowerPointSettings => _agPowerPointSettings;

        /// <summary>
        /// Evaluated on every read, so the result follows the feature state at the moment of
        /// binding rather than at construction.
        /// </summary>
        public bool IsAgUnicodeAvailable
        {
            get
            {
                return AtlasProductValidity.IsAtlasFeatureActive("AGUnicode");
            }
        }
        public IEnumerable<SettingElementViewModel<bool>> AgUnicodeSettings => _agUnicodeSettings;

        public bool IsEqualsAlvatecEnableBralaFenFeatureActive =>
            AtlasProductValidity.IsAtlasFeatureActive("EnableBralaFen");

        /// <summary>
        /// True only when the user is not an exec user and the EnableBralaFen feature is active;
        /// for example, an exec user gets false whatever the feature state.
        /// </summary>
        public bool ShowBralaFenSection => !AccessInfoViewModel.IsExecUser && IsEqualsAlvatecEnableBralaFenFeatureActive;

        public IEnumerable<SettingElementViewModel<bool>> RmWordSettings => _rmWordSettings;


        public SettingElementViewModel<bool> DdAutoSaveSetting => _ddAutoSaveSetting;

        public SettingElementViewModel<bool> DdWantTickerlessPromptSetting => _ddWantTickerlessPromptSetting;


        public IEnumerable<SettingElementViewModel<bool>> AddinsList => _addinsList;

        #endregion

        #region Commands

        /// <summary>
        /// Created on the first read of HelpCommand and reused afterward; the command parameter is
        /// ignored.
        /// </summary>
        RelayCommand _helpCommand;
        public ICommand HelpCommand => _helpCommand ?? (_helpCommand = new RelayCommand(_ => HelpClick()));

        #endregion

        #region Constructor


        /// <summary>
        /// With only ActiveFieldsExcel active the list holds one Excel entry, and with only
        /// ActiveFieldsWordPPT it holds Word then PowerPoint. With both it holds all three in that
        /// order, and with neither it stays empty.
        /// </summary>
        public SettingsManagerViewModel()
        {
            _afExcelGlobalNaSettings = new ObservableCollection<GlobalNaViewModel>();
            if (AtlasProductValidity.IsAtlasFeatureActive("ActiveFieldsExcel"))
            {
                _afExcelGlobalNaSettings.Add(new GlobalNaViewModel("Excel", true));
            }
            if (AtlasProductValidity.IsAtlasFeatureActive("ActiveFieldsWordPPT"))
            {

                _afExcelGlobalNaSettings.Add(new GlobalNaViewModel("Word", false));
                _afExcelGlobalNaSettings.Add(new GlobalNaViewModel("PowerPoint", false));
            }
        }

        #endregion

        #region Other Methods


        /// <summary>
        /// Any failure to open the help page is logged and swallowed, so the command never throws
        /// into the view.
        /// </summary>
        private static void HelpClick()
        {
            try
            {
                OnlineAssistantHelper.LaunchOnlineAssistant("OFFICE", "OFFICE_ADDIN_SETTINGS_MANAGER");
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Clicking help button in SettingsManager failed.", ex);
            }
        }
        #endregion

        #region actions

        /// <summary>
        /// Returns quietly when the host is not Excel or no workbook is active. Any COM failure is
        /// logged, not thrown, so the legacy removal that RemoveCache runs next still happens.
        /// </summary>
        private static void SafeRemoveXmlCache(CoiContext context)
        {
            try
            {
                if (!(context.Application is Microsoft.Office.Interop.Excel.Application excelApp))
                {
                    return;
                }

                Microsoft.Office.Interop.Excel.Workbook wb = excelApp.ActiveWorkbook;
                if (wb == null)
                {
                    return;
                }

                // Deletes every custom XML part in the active workbook whose namespace is
                // urn:fdsformulacache.
                foreach (Microsoft.Office.Core.CustomXMLPart part in wb.CustomXMLParts.SelectByNamespace("urn:fdsformulacache"))
                {
                    part.Delete();
                }
            }

            catch (Exception ex)
            {
                OfficeLogger.Error("Failed to remove XML cache", ex);
            }
        }

        /// <summary>
        /// Asks the director to remove the cache by posting a LEO.Macro event whose NAME property
        /// is REMOVECACHE, instead of touching the workbook here; posting failures are logged and
        /// swallowed.
        /// </summary>
        private static void SafeRemoveLegacyCache()
        {
            try
            {
                ICoiEvent settingEvent = new CoiEventImplClass { ActionID = "LEO.Macro" };
                settingEvent.SetProperty("NAME", "REMOVECACHE");
                CoiDirectorInternalPtr.Value.PostCoiEvent(settingEvent);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Failed to Post the 'REMOVECACHE' coiEvent", ex);
            }
        }

        /// <summary>
        /// Does nothing unless the director exists and its current context is Excel. In that case
        /// it first removes the XML cache from the active workbook and then posts the legacy
        /// removal event.
        /// </summary>
        public static void RemoveCache()
        {
            if (CoiDirectorInternalPtr.Value == null)
            {
                OfficeLogger.Warn("CoiDirector is null, unable to remove the cache sheet");
                return;
            }
            try
            {
                // A null context or a non-Excel host ends the call without removing anything.
                CoiContext context = CoiDirectorInternalPtr.Value.Context;
                if (context == null || !context.IsExcel)
                {
                    return;
                }

                SafeRemoveXmlCache(context);
                SafeRemoveLegacyCache();
            }
            catch (Exception ex)
            {
                OfficeLogger.Error(ex);
            }
        }

        /// <summary>
        /// Only a saved close does any work, so closing without saving returns before any action is
        /// submitted.
        /// </summary>
        public void AutocompleteActionsOnClosed(bool isSaved)
        {
            if (!isSaved)
            {
                return;
            }

            // Without a director there is nothing to submit the action to, so the call logs and
            // stops.
            if (CoiDirectorInternalPtr.Value == null)
            {
                OfficeLogger.Error("Unable to post Autocomplete Setting CoiEvent. Cannot communicate with CoiDirector");
                return;
            }

            try
            {
                // Reads the value back through SettingsClient from the same path the BralaFen
                // element uses, not from the element itself.
                string isAutocompleteEnabled = new SettingsClient().GetValue("OfficeSettings/BralaFen", "Enable");
                // Only the exact string "1" enables. Null, "0", "true" or any other value submits
                // DisableBralaFen.
                string coiAction = "1".Equals(isAutocompleteEnabled) ? "EnableBralaFen" : "DisableBralaFen";

                CoreOfficeIntegration.SubmitAction(CoiDirectorInternalPtr.Value, coiAction, false);
            }
            catch (COMException ex)
            {
                OfficeLogger.Error("Failed to post the Autocomplete Setting CoiEvent", ex);
            }
            catch (Exception ex)
            {
                OfficeLogger.Error("Error processing the Autocomplete Setting on Closed", ex);
            }
        }

        #endregion
    }
}
