// Stands in for Office: a combo box control of a command bar (such as the undo list), as FindControl returns it.
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("6A41B543-D926-4FC1-957F-8C9AB5EB2895"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface CommandBarComboBox : CommandBarControl
    {
        int ListCount { get; }

        /// <summary>The list's entry at the 1-based index.</summary>
        [IndexerName("List")]
        string this[int Index] { get; }
    }
}
