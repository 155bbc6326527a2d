
namespace BelreVo.Platform.Application.ICS.Application.MessageManagers
{
    /// <summary>
    /// The application's dialog manager, as the UI services export it (ApplicationDialogManager).
    /// </summary>
    public interface IMessageManager
    {

    }
}
