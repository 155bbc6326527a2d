using BelreVo.Platform.DataServices;
using BelreVo.Platform.Environment;
using System.Threading.Tasks;

namespace BelreVo.COIWidgets.CoiHook.SettingsManager
{
    public interface IFdsAdminService
    {
        Task<ICAccessInfo> GetCAccessInfoAsync();
    }

    public class FdsAdminServiceWrapper : IFdsAdminService
    {
        private readonly FdsAdminService _fdsadminservice;
        public FdsAdminServiceWrapper(FdsAdminService admin)
        {
            _fdsadminservice = admin;
        }
        /// <summary>
        /// The service result is wrapped so callers see only ICAccessInfo and never the concrete
        /// CAccessInfo type.
        /// </summary>
        public async Task<ICAccessInfo> GetCAccessInfoAsync()
        {
            return new CAccessInfoWrapper(await _fdsadminservice.GetCAccessInfoAsync());
        }
    }
}
