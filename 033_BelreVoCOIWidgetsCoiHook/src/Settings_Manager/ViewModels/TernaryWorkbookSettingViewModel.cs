namespace BelreVo.COIWidgets.CoiHook.Settings_Manager.ViewModels
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Linq;
    using System.Runtime.InteropServices;
    using System.Windows;
    using BelreVo.Interop.CoiDirector;
    using BelreVo.Interop.CoiEvent;
    using BelreVo.Utilities.Atlas;
    using BelreVo.Utilities.Office;

    /// <summary>
    /// A setting element containing a ComboBox with 3 options 
    /// where the data is stored in a workbook.
    /// </summary>
    internal class TernaryWorkbookSettingViewModel : SettingElementViewModel<TernaryElementSettings>
    {
        private readonly Dictionary<TernaryElementSettings, int> _valueMapping;
        private readonly string _getMacroName;
        private readonly string _setMacroName;
        private readonly ICoiDirectorInternal _coiDirectorInternalPtr;

        /// <summary>
        /// Gets a text for the default option in the ComboBox.
        /// </summary>
        public string Default { get; private set; }

        /// <summary>
        /// Gets a text for the first option in the ComboBox.
        /// </summary>
        public string Option1 { get; private set; }

        /// <summary>
        /// Gets a text for the second option in the ComboBox.
        /// </summary>
        public string Option2 { get; private set; }

        /// <summary>Initializes a new instance of the <see cref="TernaryWorkbookSettingViewModel" /> class.</summary>
        /// <param name="content">The GUI checkbox label.</param>
        /// <param name="valueMapping">A mapping of the values in the combobox to the values in the workbook.</param>
        /// <param name="getMacroName">The name of the macro that retrieves the value from the workbook.</param>
        /// <param name="setMacroName">The name of the macro that sets the value to the workbook.</param>
        /// <param name="events">SettingEvents instnace from SettingsManagerViewModel.</param>
        /// <param name="defaultOptionContent">A text for the default option in the ComboBox.</param>
        /// <param name="option1Content">A text for the first option in the ComboBox.</param>
        /// <param name="option2Content">A text for the second option in the ComboBox.</param>
        /// <param name="isSettingEnabled">Whether the setting should be enabled/visible.</param>
        public TernaryWorkbookSettingViewModel(string content, IDictionary<TernaryElementSettings, int> valueMapping,
            string getMacroName, string setMacroName, SettingEvents events,
            string defaultOptionContent = null, string option1Content = null, string option2Content = null, bool isSettingEnabled = true)
            : base(content, null, TernaryElementSettings.Default, events, null, isSettingEnabled)
        {
            // A copy of the mapping, so the caller cannot change the option-to-workbook values
            // after construction.
            _valueMapping = new Dictionary<TernaryElementSettings, int>(valueMapping);
            _getMacroName = getMacroName;
            _setMacroName = setMacroName;
            Default = defaultOptionContent;
            Option1 = option1Content;
            Option2 = option2Content;

            try
            {
                // A failed COM activation leaves the pointer null; both impl methods then fall
                // back to no-ops, and the element is shown disabled.
                _coiDirectorInternalPtr = (ICoiDirectorInternal)Activator.CreateInstance(Type.GetTypeFromProgID("BelreVo.CoiDirector"));
            }
            catch (Exception e)
            {
                IsSettingEnabled = false;
                ToolTip = Properties.Resources.SettingsManagerDialog_ErrorLoadingSettingToolTip;
                OfficeLogger.Error("Unable to create an instance of CoiDirector", e);
            }
        }

        /// <summary>
        /// Calls the concrete initialize setting logic.
        /// </summary>
        /// <returns>TernaryElementSettings value corresponding to the setting from the Excel workbook.</returns>
        protected override TernaryElementSettings initializeSettingImpl()
        {
            // The constructor has already disabled the element and logged why, so this just
            // returns the default.
            if (_coiDirectorInternalPtr == null)
            {
                return TernaryElementSettings.Default;
            }

            try
            {
                // Only available in Excel, returns TernaryElementSettings.Default in other environments.
                if (!((ICoiContext)_coiDirectorInternalPtr.Context).IsExcel)
                {
                    return DefaultValue;
                }

                // The get macro is run synchronously through PostCoiEvent, and its output is read
                // from the same event's "RESULT" property afterwards.
                var leoMacroEvent = (BelreVo.Interop.CoiDirector.ICoiEvent)new CoiEventImplClass();
                leoMacroEvent.ActionID = "LEO.Macro";
                leoMacroEvent.SetProperty("NAME", _getMacroName);
                _coiDirectorInternalPtr.PostCoiEvent(leoMacroEvent);
                // The cast to int throws InvalidCastException when RESULT is missing or not an
                // int, and neither catch below handles that exception.
                var rawValue = (int)leoMacroEvent.GetProperty("RESULT");

                // A value missing from the mapping is treated as an invalid macro result.
                if (!_valueMapping.ContainsValue(rawValue))
                {
                    throw new InvalidEnumArgumentException("RESULT", rawValue, typeof(TernaryElementSettings));
                }

                var optionSelection = _valueMapping.First(keyValuePair => rawValue == keyValuePair.Value);
                var selectedValue = optionSelection.Key;
                var selectedIndex = (int)selectedValue;

                // Only enum members 0 through 2 are accepted; a mapping key outside that range is
                // treated as an invalid macro result.
                if (selectedIndex >= 0 && selectedIndex <= 2)
                {
                    return selectedValue;
                }

                throw new InvalidEnumArgumentException("RESULT", rawValue, typeof(TernaryElementSettings));
            }
            catch (InvalidEnumArgumentException e)
            {
                IsSettingEnabled = false;
                ToolTip = Properties.Resources.SettingsManagerDialog_ErrorLoadingSettingToolTip;
                OfficeLogger.Error("Received an invalid option from " + _getMacroName, e);
            }
            catch (COMException e)
            {
                IsSettingEnabled = false;
                ToolTip = Properties.Resources.SettingsManagerDialog_ErrorLoadingSettingToolTip;
                OfficeLogger.Error("Failed to communicate with LEO in order to load the current value of the setting from " + _getMacroName,
                    e);
            }

            // Both catch paths disable the element and end here, so CurrentValue and OriginalValue
            // match and no change is reported.
            return TernaryElementSettings.Default;
        }

        /// <summary>
        /// Calls the concrete persist setting logic.
        /// </summary>
        /// <returns>Returns <c>true</c> if succeeded, <c>false</c> otherwise.</returns>
        protected override bool persistSettingImpl()
        {
            if (_coiDirectorInternalPtr == null)
            {
                // Reporting success when no COM instance exists keeps the save from being flagged
                // as failed for a setting that was never usable.
                return true;
            }

            try
            {
                // Only available in Excel, returns true in other environments.
                if (!((ICoiContext)_coiDirectorInternalPtr.Context).IsExcel)
                {
                    return true;
                }

                var leoMacroEvent = (BelreVo.Interop.CoiDirector.ICoiEvent)new CoiEventImplClass();
                leoMacroEvent.ActionID = "LEO.Macro";
                leoMacroEvent.SetProperty("NAME", _setMacroName);
                // The mapped workbook value goes to the set macro as its "PARAMETERS"; an unmapped
                // CurrentValue throws KeyNotFoundException, which the COMException catch does not
                // handle.
                leoMacroEvent.SetProperty("PARAMETERS", _valueMapping[CurrentValue]);
                _coiDirectorInternalPtr.PostCoiEvent(leoMacroEvent);

                // Success means only that the event was posted without a COM error; the macro's
                // own outcome is not checked.
                return true;
            }
            catch (COMException e)
            {
                OfficeLogger.Error("Failed to communicate with LEO. Setting was unable to be persisted to the workbook via " + _setMacroName,
                    e);
                return false;
            }
        }
    }
}
