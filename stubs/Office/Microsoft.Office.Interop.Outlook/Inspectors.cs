// Stands in for Office (Outlook): the application's open item windows, their NewInspector event, and
// the class behind it.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    public delegate void InspectorsEvents_NewInspectorEventHandler(Inspector Inspector);

    [ComImport, Guid("EAE06A62-D6CC-483B-8811-AD2E127A1545")]
    public interface _Inspectors : IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        Inspector this[object Index] { get; }
    }

    [ComImport, Guid("BCE40C68-6293-4156-B6E9-F2E2A7EFE494")]
    public interface InspectorsEvents_Event
    {
        event InspectorsEvents_NewInspectorEventHandler NewInspector;
    }

    /// <summary>
    /// No Add is declared; Outlook's Inspectors.Add makes an inspector for an item, while here one
    /// enters the list only through InspectorsClass.Open.
    /// </summary>
    [ComImport, Guid("88316690-BF31-41B6-88B5-11CED902905F")]
    public interface Inspectors : _Inspectors, InspectorsEvents_Event
    {
    }

    public class InspectorsClass : Inspectors
    {
        internal readonly List<InspectorClass> List = new List<InspectorClass>();

        public int Count => List.Count;

        [IndexerName("_Default")]
        public Inspector this[object Index] => Index is int position && position >= 1 && position <= Count
            ? List[position - 1]
            : throw new COMException("No inspector " + Index + ".");

        public event InspectorsEvents_NewInspectorEventHandler NewInspector;

        /// <summary>Shows an item's inspector; a new one is announced by NewInspector.</summary>
        internal void Open(InspectorClass inspector)
        {
            if (List.Contains(inspector))
                return;
            List.Add(inspector);
            NewInspector?.Invoke(inspector);
        }

        public IEnumerator GetEnumerator()
        {
            return List.ToArray().GetEnumerator();
        }
    }
}
