/*
 * Adapts a content item's entity text ranges onto a Word editor as colored highlights and
 * per-highlight context menus. WordEditorContentView takes a reference on a WordEditor, creates a
 * WordEditorHighlight bound to it, and builds a WordEditorContentViewModel from the editor's and
 * the highlight's view models. That view model maps text positions to Word range starts when
 * ranges arrive, either all at once in SyncWithTextRanges or one at a time in TextRangeUpdated. It
 * maps back from a range start when the highlight asks for a menu. Release tears down the
 * highlight, the editor reference and the view model.
 */
using System;
using BelreVo.TaskPane.Lib.Word;
using System.Windows.Controls;
using BelreVo.TaskPane.Panes.OutlookMain.Models;
using BelreVo.TaskPane.Panes.OutlookMain.ViewModels;

#pragma warning disable 1591

namespace BelreVo.TaskPane.Panes.OutlookMain.Utilities
{
    // A ContentView wraps some type of content window, allowing potentially replacable content
    // sources.
    public abstract class ContentView
    {
        // A controller controls the View has read access to a ViewModel
        public abstract ContentViewModel ViewModel
        {
            get;
        }

        /// <summary>
        /// Each implementation decides whether the wrapped window has content to show; the Word
        /// view reports true only while its editor has a document.
        /// </summary>
        public abstract bool Valid
        {
            get;
        }

        /// <summary>
        /// Frees what the view holds; the Word view drops its highlight, its editor reference and
        /// its view model.
        /// </summary>
        public abstract void Release();
    }

    // WordEditor Content View Model
    public class WordEditorContentViewModel : ContentViewModel
    {
        private readonly WordEditorViewModel _editorViewModel;
        private readonly WordEditorHighlightViewModel _highlightViewModel;

        private bool _hidden;
        public override bool Hidden
        {
            get
            {
                return _hidden;
            }
            set
            {
                _hidden = value;
                // Note that the WordEditorHighlights hide the ranges.
            }
        }

        /// <summary>
        /// Hands LeftMenuTrigger to the highlight view model as a callback, so the highlight side
        /// can ask this object for a menu given a Word range start.
        /// </summary>
        public WordEditorContentViewModel(WordEditorViewModel editorViewModel, WordEditorHighlightViewModel highlightViewModel)
            : base()
        {
            _editorViewModel = editorViewModel;
            _highlightViewModel = highlightViewModel;
            _highlightViewModel.LeftMenuTrigger = LeftMenuTrigger;
        }

        public override void Dispose()
        {
            if (Disposed)
            {
                return;
            }

            // Detaching the callback first stops the highlight side from calling into this object
            // once it is disposed; base.Dispose then runs Clear and marks the object disposed.
            _highlightViewModel.LeftMenuTrigger = null;
            base.Dispose();
        }

        // Syncrhronize State on Creation with Existing Text Ranges.
        protected override void SyncWithTextRanges()
        {
            var eventSender = Mapping;
            if (eventSender == null)
            {
                return;
            }

            if (_editorViewModel.WordDocument == null)
            {
                return;
            }

            var wordMap = _editorViewModel.WordDocument.Mapping;
            if (wordMap == null)
            {
                //word map may be null if the document contents are null.
                return;
            }

            // Keys of TextRanges are text positions; each range's Index is turned into a Word
            // range start through the document mapping before the highlight is added with the
            // range's length.
            foreach (int textPos in eventSender.TextRanges.Keys)
            {
                TextRange textRange = eventSender.TextRanges[textPos];
                Entity entity = eventSender.Entities[textPos];
                if (entity == null)
                {
                    return;
                }
                int rangeStart = wordMap.GetRangeStartAtTextPos(textRange.Index);

                _highlightViewModel.AddHighlight(rangeStart, textRange.Length, GetHighlightColor(entity));
            }
        }

        // Update State when Text Ranges become available asynchronously.
        protected override void TextRangeUpdated(TextRange range)
        {
            var eventSender = Mapping;
            if (eventSender == null)
            {
                return;
            }

            if (_editorViewModel.WordDocument == null)
            {
                return;
            }

            var wordMap = _editorViewModel.WordDocument.Mapping;
            if (wordMap == null)
            {
                //word map may be null if the document contents are null.
                return;
            }

            // Entities is keyed by the same text position that the range carries in Index.
            Entity entity = eventSender.Entities[range.Index];
            if (entity == null)
            {
                return;
            }
            int rangeStart = wordMap.GetRangeStartAtTextPos(range.Index);

            _highlightViewModel.AddHighlight(rangeStart, range.Length, GetHighlightColor(entity));
        }

        /// <summary>
        /// Resolved entities are drawn lime and unresolved ones medium turquoise, so the two kinds
        /// can be told apart in the editor.
        /// </summary>
        private static System.Drawing.Color GetHighlightColor(Entity entity)
        {
            if (entity.IsUnresolved == false)
            {
                return System.Drawing.Color.Lime;
            }
            else
            {
                return System.Drawing.Color.MediumTurquoise;
            }
        }

        /// <summary>
        /// Reverses the mapping used for highlighting: the Word range start becomes a text
        /// position, which selects the TextRange and its Entity. contextMenu stays null on every
        /// early return, which the caller receives as no menu.
        /// </summary>
        public void LeftMenuTrigger(int rangeStart, out System.Windows.Controls.ContextMenu contextMenu)
        {
            contextMenu = null;
            if (Disposed)
            {
                //avoid null reference exceptions
                return;
            }

            var eventSender = Mapping;
            if (eventSender == null)
            {
                return;
            }

            // Should recognize event sender to guard against window swaps.

            var wordMap = _editorViewModel.WordDocument.Mapping;
            if (wordMap == null)
            {
                return;
            }

            int txtPos = wordMap.GetTextStartAtRangePos(rangeStart);

            TextRange range = eventSender.TextRanges[txtPos];
            if (range == null)
            {
                return;
            }
            // find out the number of possible entities we can display for this text range
            int possibleEntityCount = eventSender.PossibleEntities[range.Contents].Count;
            // A text range with no candidate entities for its contents gets no menu.
            if (possibleEntityCount == 0)
            {
                return;
            }

            if (!eventSender.Entities.ContainsKey(txtPos))
            {
                //trying to get a menu on an unresolved highlighted section that was not a possible entity.
                return;
            }

            // A resolved entity gets an item menu that also carries the report selection context;
            // an unresolved one gets a disambiguation menu, built without that context.
            if (!eventSender.Entities[txtPos].IsUnresolved)
            {
                var itemMenuViewModel = new EntityItemMenuViewModel(SelectedContentItem, range, SelectionViewModel, SearchMenuItemConfig);
                var itemMenu = new Controls.EntityItemMenu(itemMenuViewModel);

                contextMenu = itemMenu;
            }
            else
            {
                var disambiguationMenuViewModel = new DisambiguationMenuViewModel(SelectedContentItem, range, SearchMenuItemConfig);
                var disambiguationMenu = new Controls.DisambiguationMenu(disambiguationMenuViewModel);

                contextMenu = disambiguationMenu;
            }
        }

        // Hide Content, Clean Up State, Unregister for Events.
        protected override void Clear()
        {
            // Runs from the base Dispose; only the highlights are removed here.
            _highlightViewModel.ClearHighlights();  // Stop Manipulating the Editor
        }
    }

    public class WordEditorContentView : ContentView
    {
        private WordEditorContentViewModel _viewModel;

        public override ContentViewModel ViewModel => _viewModel;

        private WordEditor _wordEditor;
        private WordEditorHighlight _wordEditorHighlight;

        public override bool Valid => _wordEditor.ViewModel.WordDocument != null;

        /// <summary>
        /// The AddRef here is balanced by the ReleaseRef in Release, so the editor stays referenced
        /// for as long as this view is unreleased.
        /// </summary>
        public WordEditorContentView(WordEditor wordEditor)
        {
            _wordEditor = wordEditor;
            _wordEditor.AddRef();

            // The Highlights are bound to a word editor.
            var wordEditorViewModel = _wordEditor.ViewModel;
            var highlight = new WordEditorHighlight(_wordEditor);

            _wordEditorHighlight = highlight;
            _viewModel = new WordEditorContentViewModel(wordEditorViewModel, highlight.ViewModel);
        }

        /// <summary>
        /// Each member is released and set to null, so a second call does nothing. The view model
        /// is disposed last, after the highlight and the editor reference are gone.
        /// </summary>
        public override void Release()
        {
            if (_wordEditorHighlight != null)
            {
                _wordEditorHighlight.Dispose();
                _wordEditorHighlight = null;
            }

            if (_wordEditor != null)
            {
                _wordEditor.ReleaseRef();
                _wordEditor = null;
            }

            if (_viewModel != null)
            {
                _viewModel.Dispose();
                _viewModel = null;
            }
        }
    }
}
