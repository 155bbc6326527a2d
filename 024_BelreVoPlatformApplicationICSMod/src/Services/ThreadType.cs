/*
 * Names the two threads a callback can be requested on: model or UI.
 */
namespace BelreVo.Platform.Application.ICS.Model.Services
{
    public enum ThreadType
    {
        Model,
        UI
    }
}
