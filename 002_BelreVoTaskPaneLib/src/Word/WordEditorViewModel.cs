/*
 * Relays WordEditor notifications to listeners. Content changes store the new checksum on the
 * current WordDocument and raise DocumentChanged. Redraws and zoom changes raise Redraw. Left
 * clicks ask the single installed MenuTrigger for a context menu, which is then attached to the
 * editor that was clicked. It also holds the WordDocument from which the highlight view model
 * reads positions.
 */
using System;
using System.Drawing;
using BelreVo.Utilities.Office.Word;

namespace BelreVo.TaskPane.Lib.Word
{
    public class WordEditorViewModel
    {
        #region Event Args

        public class DocumentChangedEventArgs : EventArgs
        {
            private readonly WordDocument _document;

            public WordDocument Document
            {
                get { return _document; }
            }

            public DocumentChangedEventArgs(WordDocument document)
            {
                _document = document;
            }
        }

        public class RedrawEventArgs : EventArgs
        {
            private readonly bool _movedOrResized;

            public bool MovedOrResized
            {
                get { return _movedOrResized; }
            }

            public RedrawEventArgs(bool movedOrResized)
            {
                _movedOrResized = movedOrResized;
            }
        }

        #endregion

        #region Events

        public event EventHandler<DocumentChangedEventArgs> DocumentChanged;
        public event EventHandler<RedrawEventArgs> Redraw;

        #endregion

        private WordDocument _wordDocument;

        public delegate void MenuTrigger(bool enable, Point pos, out System.Windows.Controls.ContextMenu contextMenu);

        /// <summary>
        /// Holds a single delegate: setting it replaces the previous one, and null turns left-click
        /// menus off.
        /// </summary>
        public MenuTrigger LeftMenuTrigger
        {
            set { _leftMenuTrigger = value; }
        }

        private MenuTrigger _leftMenuTrigger;

        public WordDocument WordDocument
        {
            get { return _wordDocument; }
            set { _wordDocument = value; }
        }

        /// <summary>
        /// WordDocument must be set first, because its CheckSum is assigned before DocumentChanged
        /// is raised.
        /// </summary>
        public void OnContentChanged(object sender, WordEditorContentChangedEventArgs args)
        {
            _wordDocument.CheckSum = args.CheckSum;

            if (DocumentChanged != null) DocumentChanged(this, new DocumentChangedEventArgs(_wordDocument));
        }

        public void OnRedraw(object sender, RedrawEventArgs args)
        {
            // Forwarded with this view model as the sender, which subscribers such as the
            // highlight view model check.
            if (Redraw != null) Redraw(this, args);
        }

        /// <summary>
        /// Trigger left-click menu
        /// </summary>
        internal void OnLeftClickMenuTrigger(object sender, WordEditor.MenuTriggerEventArgs args)
        {
            if (_leftMenuTrigger == null) return;

            System.Windows.Controls.ContextMenu contextMenu;

            _leftMenuTrigger(args.Enable, args.Pos, out contextMenu);

            if (contextMenu == null) return;

            var wordEditor = sender as WordEditor;
            // The menu is attached only when the sender is a WordEditor; otherwise it is dropped.
            if (wordEditor != null)
            {
                wordEditor.AttachContextMenu(args.Pos, contextMenu);
            }

            return;
        }

        /// <summary>
        /// When the zoom changes redraw the highlights
        /// </summary>
        public void OnZoomChanged(object sender, WordEditorZoomChangedEventArgs args)
        {
            if (Redraw == null) return;

            // Zoom moves every highlight, so it is reported as moved or resized. This makes the
            // highlight view model hide the highlights and wait for stable positions.
            Redraw(this, new RedrawEventArgs(true));
        }
    }
}
