// Stands in for Office (Outlook): the application's explorer windows, and the class behind it.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Outlook
{
    public delegate void ExplorersEvents_NewExplorerEventHandler(Explorer Explorer);

    [ComImport, Guid("39DBC541-A4E3-4657-A636-E7717987EBBE")]
    public interface ExplorersEvents_Event
    {
        event ExplorersEvents_NewExplorerEventHandler NewExplorer;
    }

    /// <summary>
    /// No Add is declared; Outlook's Explorers.Add opens a new explorer on a folder, while here
    /// explorers come in only through ExplorersClass.Open.
    /// </summary>
    [ComImport, Guid("277E19A8-DBCE-463A-A05B-E39FCA0A3DE2")]
    public interface Explorers : IEnumerable, ExplorersEvents_Event
    {
        int Count { get; }

        [IndexerName("_Default")]
        Explorer this[object Index] { get; }
    }

    public class ExplorersClass : Explorers
    {
        internal readonly List<ExplorerClass> List = new List<ExplorerClass>();

        public int Count => List.Count;

        [IndexerName("_Default")]
        public Explorer this[object Index] => Index is int position && position >= 1 && position <= Count
            ? List[position - 1]
            : throw new COMException("No explorer " + Index + ".");

        public event ExplorersEvents_NewExplorerEventHandler NewExplorer;

        internal void Open(ExplorerClass explorer)
        {
            if (List.Contains(explorer))
                return;
            List.Add(explorer);
            NewExplorer?.Invoke(explorer);
        }

        public IEnumerator GetEnumerator()
        {
            return List.ToArray().GetEnumerator();
        }
    }
}
