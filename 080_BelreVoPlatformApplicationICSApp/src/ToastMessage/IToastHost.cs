
namespace BelreVo.Platform.Application.ICS.Application.ToastMessage
{
    /// <summary>
    /// The members of ToastMessageManagerViewModel that its callers use through the service; ToastMessageManagerViewModel implements it.
    /// </summary>
    public interface IToastHost
    {
        void ToastHasHidden(ToastMessageViewModel toast);
        void AddToast(ToastMessageParameters toastMessageParams);
    }
}
