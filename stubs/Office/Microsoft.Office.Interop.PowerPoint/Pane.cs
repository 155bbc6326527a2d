// Stands in for Office (PowerPoint): the panes of a window, and the classes behind them. A window of the
// stand-in shows the normal view: the thumbnails, the slide and the notes.
using System.Collections;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("E3C9B0A4-71D2-4B5E-8F36-0A9D2C4E6B17")]
    public interface Pane
    {
        PpViewType ViewType { get; }
        MsoTriState Active { get; }
        void Activate();
    }

    [ComImport, Guid("A51F6C08-3E9D-4B27-8C14-D7E02B9F6A35")]
    public interface Panes : IEnumerable
    {
        int Count { get; }

        [IndexerName("_Default")]
        Pane this[int Index] { get; }
    }

    public class PaneClass : Pane
    {
        private readonly PanesClass _panes;

        internal PaneClass(PanesClass panes, PpViewType viewType)
        {
            _panes = panes;
            ViewType = viewType;
        }

        public PpViewType ViewType { get; }
        public MsoTriState Active => _panes.ActivePane == this ? MsoTriState.msoTrue : MsoTriState.msoFalse;

        public void Activate()
        {
            _panes.ActivePane = this;
        }
    }

    public class PanesClass : Panes
    {
        private readonly PaneClass[] _panes;

        internal PanesClass()
        {
            // Every window gets the same three panes, those of the normal view, and the slide pane
            // starts as the active one; in PowerPoint, the views other than the normal view have a
            // single pane.
            _panes = new[] { new PaneClass(this, PpViewType.ppViewThumbnails), new PaneClass(this, PpViewType.ppViewSlide), new PaneClass(this, PpViewType.ppViewNotesPage) };
            ActivePane = _panes[1];
        }

        internal PaneClass ActivePane { get; set; }

        public int Count => _panes.Length;

        [IndexerName("_Default")]
        public Pane this[int Index] => Index >= 1 && Index <= _panes.Length ? _panes[Index - 1] : throw new COMException("No pane " + Index + ".");

        public IEnumerator GetEnumerator() => _panes.GetEnumerator();
    }
}
