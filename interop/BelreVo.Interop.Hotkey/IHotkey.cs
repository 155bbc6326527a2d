// Interop assembly of the program's native hot key part, written from its callers
// (089 HotKeyConnector.Connector implements it for the hot key engine).
using System.Runtime.InteropServices;

namespace BelreVo.Interop.Hotkey
{
    /// <summary>
    /// What the hot key engine asks of a connector: every macro, key and hot key binding as one XML document.
    /// </summary>
    [ComVisible(true), Guid("3E1B7C52-9A0D-4C8E-8F36-2D5A41C7B9E0"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IHotkey
    {
        /// <summary>
        /// The bindings as XML, or null when they could not be read.
        /// </summary>
        [DispId(1)]
        string GetHotKeysXml();
    }
}
