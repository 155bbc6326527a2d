// Stands in for Office (Excel): the conditional formats of a range (Range.FormatConditions), and the class
// behind them. The stand-in keeps no conditional formats: a range has none, and deleting them deletes none.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
    [ComImport, Guid("707B66E4-BA80-4108-BD25-D45EDFDE17EA")]
    public interface FormatConditions : System.Collections.IEnumerable
    {
        int Count { get; }

        /// <summary>Deletes the range's conditional formats.</summary>
        void Delete();
    }

    public class FormatConditionsClass : FormatConditions
    {
        public int Count => 0;

        public System.Collections.IEnumerator GetEnumerator()
        {
            yield break;
        }

        public void Delete()
        {
        }
    }
}
