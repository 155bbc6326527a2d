// Interop assembly through which the add-in asks for its menu resources, written from its caller:
// 031 OfficeMenuResourceManagerWrapper implements both interfaces.
using System.Runtime.InteropServices;

namespace BelreVo.Interop.OfficeMenuResource
{
    /// <summary>
    /// Which of Outlook's item ribbons is asked for.
    /// </summary>
    public enum OutlookResource
    {
        EMail,
        Appointment
    }

    /// <summary>
    /// The ribbon and the action map, pruned for the user and the Office version.
    /// </summary>
    [ComVisible(true), Guid("45CA44BB-CB8A-46EA-928F-CA39600A24C6"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IOfficeMenuResource
    {
        /// <summary>
        /// The ribbon XML for an Office major version such as "16".
        /// </summary>
        [DispId(1)]
        string GetOfficeRibbonXml(string officeVersion);

        /// <summary>
        /// The action map XML: which component handles each ActionID.
        /// </summary>
        [DispId(2)]
        string GetOfficeActionMapXml();
    }

    [ComVisible(true), Guid("4D4BE749-3453-4621-BB36-2676A5B143EB"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IOfficeMenuResource2 : IOfficeMenuResource
    {
        /// <summary>
        /// The ribbon XML of an Outlook mail or appointment window.
        /// </summary>
        [DispId(3)]
        string GetOutlookSpecificRibbonXml(string officeVersion, OutlookResource resourceName);

        [DispId(4)]
        string GetOfficeGlobalSettingsXml();
    }
}
