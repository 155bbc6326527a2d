// Stands in for Office: an application's command bars, and the class behind them. The stand-in shows no
// user interface, so it has no controls to find and no ribbon control is visible.
using System.Collections;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("000C0302-0000-0000-C000-000000000046")]
    public interface CommandBars : _CommandBars
    {
        bool GetVisibleMso(string idMso);
        bool GetEnabledMso(string idMso);
        void ExecuteMso(string idMso);
    }

    public class CommandBarsClass : CommandBars
    {
        public CommandBarControl FindControl([Optional] object Type, [Optional] object Id, [Optional] object Tag, [Optional] object Visible) => null;

        public bool GetVisibleMso(string idMso) => false;

        public bool GetEnabledMso(string idMso) => false;

        public void ExecuteMso(string idMso)
        {
            throw new COMException("The control " + idMso + " is not available.");
        }

        public IEnumerator GetEnumerator() => new object[0].GetEnumerator();
    }
}
