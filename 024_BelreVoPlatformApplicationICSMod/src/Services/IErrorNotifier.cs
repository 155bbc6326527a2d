/*
 * Declares one method that passes an error message on for reporting.
 */
namespace BelreVo.Platform.Application.ICS.Model.Services
{
    public interface IErrorNotifier
    {
        void NotifyError(string message);
    }
}
