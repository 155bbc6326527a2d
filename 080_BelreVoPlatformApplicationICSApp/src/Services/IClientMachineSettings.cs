
namespace BelreVo.Platform.Application.ICS.Application.Services
{
    /// <summary>
    /// The members of ClientMachineSettings that its callers use through the service; ClientMachineSettings implements it.
    /// </summary>
    public interface IClientMachineSettings
    {
        float GetDpi();
    }
}
