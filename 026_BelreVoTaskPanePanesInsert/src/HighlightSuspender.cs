/*
 * Sets the context's SuspendHighlight flag for the lifetime of a using block, then restores
 * whatever value it held before, so nested suspensions unwind to the right state.
 */
using System;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert
{
    public class HighlightSuspender : IDisposable
    {
        readonly bool _previous;
        readonly InsertControlViewModelBase _context;

        public HighlightSuspender(InsertControlViewModelBase context)
        {
            _context = context;
            _previous = _context.SuspendHighlight;
            _context.SuspendHighlight = true;
        }

        public void Dispose()
        {
            _context.SuspendHighlight = _previous;
        }
    }
}
