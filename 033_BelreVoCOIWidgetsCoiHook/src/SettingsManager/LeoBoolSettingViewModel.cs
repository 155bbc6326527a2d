/*
 * Boolean registry setting that, when running in Excel, asks a loaded component to apply the value
 * by running a named macro through the COM CoiDirector. Otherwise it writes the registry through
 * the base class. Every handled failure falls back to that base registry write.
 */
using System;
using BelreVo.Interop.CoiEvent;
using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Office;

namespace BelreVo.COIWidgets.CoiHook.SettingsManager
{
    class LeoBoolSettingViewModel : BinaryRegistryElement
    {
        private readonly string _setMacroName;
        private readonly ICoiDirectorInternal _coiDirectorInternalPtr;

        public LeoBoolSettingViewModel(string content, string registryPath, string settingName, bool defaultValue, string setMacroName, SettingEvents events, string toolTip = null, bool isSettingEnabled = true)
        : base(content, registryPath, settingName, defaultValue, events, toolTip, isSettingEnabled)
        {
            _setMacroName = setMacroName;
            try
            {
                // Created through its COM ProgID. If that fails, the field stays null and
                // persisting always goes straight to the registry.
                _coiDirectorInternalPtr = (ICoiDirectorInternal)Activator.CreateInstance(Type.GetTypeFromProgID("BelreVo.CoiDirector"));
            }
            catch (Exception e)
            {
                _coiDirectorInternalPtr = null;
                OfficeLogger.Error("Unable to create an instance of CoiDirector", e);
            }
        }

        protected override bool persistSettingImpl()
        {
            if (_coiDirectorInternalPtr == null)
            {
                OfficeLogger.Warn("CoiDirector is null, so we are unable to call " + _setMacroName + ". Still persisting the setting on disk.");
                return base.persistSettingImpl();
            }
            try
            {
                if (!((ICoiContext)_coiDirectorInternalPtr.Context).IsExcel)
                {
                    return base.persistSettingImpl();
                }
                BelreVo.Interop.CoiDirector.ICoiEvent coiEvent = (BelreVo.Interop.CoiDirector.ICoiEvent)new CoiEventImpl();
                coiEvent.ActionID = "LEO.Macro";
                coiEvent.SetProperty("NAME", _setMacroName);
                coiEvent.SetProperty("PARAMETERS", CurrentValue);
                // If the event is not posted, the registry write happens instead. If it is posted,
                // the method returns true without calling the base write, so the registry is not
                // updated on this path.
                if (!_coiDirectorInternalPtr.PostEventIfComponentLoaded(coiEvent))
                {
                    return base.persistSettingImpl();
                }
                return true;

            }
            catch (System.Runtime.InteropServices.COMException exc)
            {
                // Only COMException is caught; any other exception from the casts or event calls
                // propagates to the caller.
                OfficeLogger.Error("Unable to update the setting value in memory. Still saving " +
                            RegistryPath + "/" + SettingName + " value to the registry", exc);
                return base.persistSettingImpl();
            }
        }
    }
}
