// Interop assembly of the program's native COI director, written from its callers: the COI
// components (001, 032, 033, 042, 043, 049, 072, 077, 098, 106, 111 ...) implement ICoiComponent,
// and every part that talks back to the director holds an ICoiDirectorInternal.
using System.Runtime.InteropServices;

namespace BelreVo.Interop.CoiDirector
{
    /// <summary>
    /// A COI component: a [ProgId] class listed under the HookKeys of an Office application. The
    /// director creates it, hands it its back pointer once, then gives it every event whose ActionID
    /// the action map routes to its ProgId.
    /// </summary>
    [ComVisible(true), Guid("6E746823-F1F3-4C42-8CD5-9F86A9E6A3B4"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface ICoiComponent
    {
        /// <summary>
        /// Set by the director right after it creates the component.
        /// </summary>
        [DispId(1)]
        ICoiDirectorInternal CoiDirectorInternal { set; }

        /// <summary>
        /// Handles one event. Results go back as properties of the event, which the caller reads
        /// once the call returns.
        /// </summary>
        [DispId(2)]
        void ProcessCommand(ICoiEvent coiEvent);
    }
}
