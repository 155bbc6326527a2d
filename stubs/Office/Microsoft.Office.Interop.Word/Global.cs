// Stands in for Office (Word): the Global object, which a part creates and holds (no member is called).
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("E549E230-BFF2-4183-96AF-FB5B673CC051"), CoClass(typeof(GlobalClass))]
    public interface Global
    {
    }

    public class GlobalClass : Global
    {
    }
}
