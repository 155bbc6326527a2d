/*
 * Puts AlvatecAdminService behind IFdsAdminService. The wrapper awaits the service's access-info
 * call and wraps the result in CAccessInfoWrapper, so callers only ever handle ICAccessInfo.
 */
using BelreVo.Platform.DataServices;
using System.Threading.Tasks;

namespace BelreVo.COIWidgets.CoiHook.SettingsManager
{
    public interface IFdsAdminService
    {
        Task<ICAccessInfo> GetCAccessInfoAsync();
    }

    public class FdsAdminServiceWrapper : IFdsAdminService
    {
        private readonly AlvatecAdminService _fdsadminservice;
        public FdsAdminServiceWrapper(AlvatecAdminService admin)
        {
            _fdsadminservice = admin;
        }
        public async Task<ICAccessInfo> GetCAccessInfoAsync()
        {
            return new CAccessInfoWrapper(await _fdsadminservice.GetCAccessInfoAsync());
        }
    }
}
