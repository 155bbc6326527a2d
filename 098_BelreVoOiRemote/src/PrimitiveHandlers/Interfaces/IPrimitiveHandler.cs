/*
 * Base contract for primitive handlers, exposing only the handler's name.
 */
namespace BelreVo.OiRemote.PrimitiveHandlers.Interfaces
{
    public interface IPrimitiveHandler
    {
        string Name { get; }
    }
}
