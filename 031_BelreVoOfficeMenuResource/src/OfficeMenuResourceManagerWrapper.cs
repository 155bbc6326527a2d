/*
 * Exposes OfficeMenuResourceManager to COM under a fixed GUID with an automatically generated
 * dispatch interface, implementing both IOfficeMenuResource and IOfficeMenuResource2. Each method
 * forwards its arguments unchanged to the matching static method, so results, including the empty
 * string returned on failure, pass straight through.
 */
using System;
using System.Runtime.InteropServices;
using BelreVo.Interop.OfficeMenuResource;

namespace BelreVo.Office.MenuResource
{
    // New com interface should also be included in AOMExe/SetupBootstrapper.xml as a file element
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.AutoDispatch)]
    [Guid("564B559B-CBB8-4640-A3B1-74D9E9C622EC")]
    public class OfficeMenuResourceManagerWrapper : IOfficeMenuResource2, IOfficeMenuResource
    {
        public string GetOfficeRibbonXml(string officeVersion)
        {
            return OfficeMenuResourceManager.GetOfficeRibbonXml(officeVersion);
        }

        public string GetOfficeActionMapXml()
        {
            return OfficeMenuResourceManager.GetOfficeActionMapXml();
        }

        public string GetOutlookSpecificRibbonXml(string officeVersion, OutlookResource resourceName)
        {
            return OfficeMenuResourceManager.GetOutlookSpecificRibbonXml(officeVersion, resourceName);
        }

        public string GetOfficeGlobalSettingsXml()
        {
            return OfficeMenuResourceManager.GetOfficeGlobalSettingsXml();
        }
    }
}
