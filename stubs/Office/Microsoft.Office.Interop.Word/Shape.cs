// Stands in for Office (Word): a floating drawing object. The stand-in's documents hold none.
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Word
{
    [ComImport, Guid("E43C8CDB-0738-48BA-BDF6-52AF9F806419")]
    public interface Shape
    {
        string Name { get; set; }
        Microsoft.Office.Core.MsoShapeType Type { get; }
        float Left { get; set; }
        float Top { get; set; }
        OLEFormat OLEFormat { get; }

        /// <summary>The shapes of a group.</summary>
        dynamic GroupItems { get; }

        LineFormat Line { get; }

        void Select([Optional] object Replace);
    }
}
