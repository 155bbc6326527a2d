using BelreVo.Platform.Dialogs.Controls;
using BelreVo.Utilities.Atlas.Settings;
using BelreVo.COIWidgets.CoiHook.Logging;
using System.Windows;
using BelreVo.Platform.DataServices;
using BelreVo.Platform.Dialogs.Forms;
using BelreVo.Platform.Environment.OfficeAppWrapper;
using BelreVo.COIWidgets.CoiHook.CydaDexs;
using BelreVo.COIWidgets.CoiHook.Properties;
using BelreVo.Platform.Dialogs;
using BelreVo.COIWidgets.CoiHook.RegistryEditorDialog;
using BelreVo.Platform.Atlas;

namespace BelreVo.COIWidgets.CoiHook.SettingsManager
{
    /// <summary>
    /// Passes HasCode straight through to the wrapped CAccessInfo, which lets account-access checks
    /// run against the interface.
    /// </summary>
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
