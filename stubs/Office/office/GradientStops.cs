// Stands in for Office: the stops of a gradient fill, and the class behind it.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Core
{
    [ComImport, Guid("094031B8-EE3E-4842-9DE1-0E7180E6EDEC"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface GradientStops : _IMsoDispObj, IEnumerable
    {
        int Count { get; }

        /// <summary>A stop by its 1-based position.</summary>
        [IndexerName("_Default")]
        GradientStop this[int Index] { get; }
    }

    public class GradientStopsClass : GradientStops
    {
        internal readonly List<GradientStopClass> List = new List<GradientStopClass>();

        public int Count => List.Count;

        [IndexerName("_Default")]
        public GradientStop this[int Index] => Index >= 1 && Index <= Count ? List[Index - 1] : throw new COMException("No gradient stop " + Index + ".");

        public IEnumerator GetEnumerator() => List.ToArray().GetEnumerator();
    }
}
