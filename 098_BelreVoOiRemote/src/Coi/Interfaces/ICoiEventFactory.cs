using BelreVo.Interop.CoiDirector;

namespace BelreVo.OiRemote.Coi.Interfaces
{
    /// <summary>
    ///     Provides creation of <see cref="ICoiEvent"/> instances.
    /// </summary>
    public interface ICoiEventFactory
    {
        /// <summary>
        ///     Creates an <see cref="ICoiEvent"/> instance if the interop implementation is available.
        /// </summary>
        /// <returns>A new <see cref="ICoiEvent"/> instance, or null if the implementation is not available.</returns>
        ICoiEvent CreateCoiEvent();
    }
}
