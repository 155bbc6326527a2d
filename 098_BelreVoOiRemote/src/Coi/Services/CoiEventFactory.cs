using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using BelreVo.OiRemote.Coi.Interfaces;

namespace BelreVo.OiRemote.Coi.Services
{
    /// <summary>
    ///     Factory for creating <see cref="ICoiEvent"/> COM objects.
    /// </summary>
    public class CoiEventFactory : ICoiEventFactory
    {
        /// <summary>
        /// The as cast returns null if the COM class does not implement ICoiEvent, which is what
        /// the interface's null return describes.
        /// </summary>
        public ICoiEvent CreateCoiEvent() => new CoiEventImplClass() as ICoiEvent;
    }
}
