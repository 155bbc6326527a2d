// Stands in for Office: a custom task pane, as its VisibleStateChange event hands it on.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("D726DD55-3EF6-499F-918B-32F930D38EA8"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface CustomTaskPane
    {
    }
}
