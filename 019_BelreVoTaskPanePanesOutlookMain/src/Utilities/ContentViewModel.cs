using System;
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using BelreVo.TaskPane.Panes.OutlookMain.ViewModels;
using BelreVo.TaskPane.Lib.Word;

#pragma warning disable 1591

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    // ContentViewModel synchronizes a BelreVo.TaskPane.Panes.OutlookMain.Models.ContentItem
    // and represents the view state.
    public abstract class ContentViewModel
    {
        private ContentItem _contentItem;

        private bool _disposed;

        // Context for Outlook Report Selection Actions.
        public ReportSelectionViewModel SelectionViewModel { protected get; set; }

        // A configuration for the Search Menu
        public Lib.FactSearchMenuItemConfig SearchMenuItemConfig { protected get; set; }

        // State for control hiding.
        public abstract bool Hidden
        {
            get;
            set;
        }

        protected bool Disposed => _disposed;

        /// <summary>
        /// Null while no content item is bound.
        /// </summary>
        protected EntityTextRangeMap Mapping => _contentItem?.EntityToTextRangeMapping;

        protected ContentItem SelectedContentItem => _contentItem;

        /// <summary>
        /// Binds to the first non-null item only; later items are ignored until the bound item is
        /// replaced, which disposes this view model for good.
        /// </summary>
        public void ContentItemUpdated(object sender, ContentItemChangedEventArgs args)
        {
            if (_disposed)
            {
                return;
            }

            if (args.NewContentItem != null && _contentItem == null)
            {
                _contentItem = args.NewContentItem;
                // Content Item may already have established some text ranges.

                if (_contentItem.EntityToTextRangeMapping.TextRanges.Count > 0)
                {
                    SyncWithTextRanges();
                }

                _contentItem.EntityToTextRangeMapping.TextRangeUpdateHandler += TextRangeUpdate;
                return;
            }

            // Content Item has been changed and is now null.  In MVP pattern, this means the view gets disposed
            // from the ViewModel side.
            if (args.OldContentItem != null && args.OldContentItem == _contentItem)
            {
                _contentItem.EntityToTextRangeMapping.TextRangeUpdateHandler -= TextRangeUpdate;
                _contentItem = null;
                Dispose();
            }
        }

        // Syncrhronize State on Creation with Existing Text Ranges.
        protected abstract void SyncWithTextRanges();

        // Update State when Text Ranges become available asynchronously.
        protected abstract void TextRangeUpdated(TextRange range);

        /// <summary>
        /// Drops events from any mapping other than the current item's, so a swapped window cannot
        /// change these highlights.
        /// </summary>
        protected void TextRangeUpdate(object sender, TextRangeUpdateEventArgs args)
        {
            if (_disposed)
            {
                return;
            }

            // Should recognize event sender to guard against window swaps.
            var eventSender = Mapping;
            if (eventSender == null || eventSender != sender)
            {
                return;
            }

            TextRangeUpdated(args.Range);
        }

        // Hide Content, Clearn Up State, Unregister for Events.
        protected abstract void Clear();

        /// <summary>
        /// Clear runs before the flag is set so subclasses can still act during cleanup; further
        /// calls do nothing.
        /// </summary>
        public virtual void Dispose()
        {
            if (_disposed)
            {
                return;
            }

            Clear();
            _disposed = true;
        }
    }
}
