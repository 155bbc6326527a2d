// Interop assembly of the program's native chart editor host, written from its one implementer
// (040's Jag.Main): the chart editor the host opens on a chart's XML, and its styleset manager.
using System.Runtime.InteropServices;

namespace BelreVo.Interop.Jag
{
    [ComVisible(true), Guid("64FAC983-809D-4CD3-A11B-663C2CDE6F59"), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IJagEditor
    {
        /// <summary>Opens the editor on the chart's XML (MODE=INSERT inserts a chart); answers the edited chart's XML.</summary>
        [DispId(1)] string EditActiveGraphMin(string chartXml);

        /// <summary>Opens the styleset manager.</summary>
        [DispId(2)] void LaunchStylesetManager();

        /// <summary>True while a modeless insert or edit is open.</summary>
        [DispId(3)] bool InModelessInsertOrEdit();
    }
}
