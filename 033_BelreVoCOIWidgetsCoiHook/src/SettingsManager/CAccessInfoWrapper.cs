/*
 * Adapts the platform's CAccessInfo to the ICAccessInfo interface by forwarding HasCode to the
 * wrapped instance, so settings code can depend on the interface instead of the concrete class.
 */
using BelreVo.Utilities.Atlas.Settings;
using System.Windows;
using BelreVo.Platform.DataServices;
using BelreVo.COIWidgets.CoiHook.Properties;
using BelreVo.Platform.Dialogs;
using BelreVo.COIWidgets.CoiHook.RegistryEditorDialog;

namespace BelreVo.COIWidgets.CoiHook.SettingsManager
{
    public class CAccessInfoWrapper : ICAccessInfo
    {
        private BelreVo.Platform.DataServices.CAccessInfo _cAccessInfo;

        public CAccessInfoWrapper(BelreVo.Platform.DataServices.CAccessInfo cAccessInfo)
        {
            _cAccessInfo = cAccessInfo;
        }

        public bool HasCode(string code)
        {
            return _cAccessInfo.HasCode(code);
        }
    }
}
