using System.Threading.Tasks;

namespace BelreVo.COIWidgets.CoiHook.SettingsManager
{
    /// <summary>
    /// Describes commonly used services from ALVATECAdmin
    /// </summary>
    public interface IAlvatecAdminService
    {
        /// <summary>
        /// Retrieves <see cref="ICAccessInfo"/> for the current user
        /// </summary>
        /// <returns>User C-Access information</returns>
        Task<ICAccessInfo> GetCAccessInfoAsync();
    }
}
