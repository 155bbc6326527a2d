using System;
using BelreVo.TaskPane.Lib;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Word;

namespace BelreVo.TaskPane.Panes.Detail
{
    /// <summary>
    /// Word context selector wrapper.
    /// </summary>
    public class WordDetailContextSelectorWrapper : IContextSelector, IContextChangedHandler
    {
        /// <summary>
        /// Constructor
        /// </summary>
        public WordDetailContextSelectorWrapper()
        {
            // The Word selection factory is given the shared PresLink instance before any
            // selection event can arrive.
            WordActiveObjectSelectionFactory.DMPresLinkAssembly = Globals.PreslinkInstance;
        }

        /// <summary>
        /// Context was selected
        /// </summary>
        public event EventHandler<SelectionChangedEventArgs> ContextSelected;

        /// <summary>
        /// Gets whether multiple items are selected in the document.
        /// </summary>
        public bool AreMultipleObjectsSelected { get; private set; }

        public void Register(ContextManagerBase contextManager)
        {
            contextManager.RegisterContextHandler(this);
        }

        public void Unregister(ContextManagerBase contextManager)
        {
            contextManager.UnregisterContextHandler(this);
        }

        /// <summary>
        /// Context changes need no action here; this wrapper reacts only to selection collection
        /// changes.
        /// </summary>
        public void HandleContextChanged(ContextManagerBase contextManager, SelectionChangedEventArgs e)
        {
        }

        public void Activate()
        {
            // nothing required in Word, because selectionchange is always fired after document open
        }

        public void Deactivate()
        {
            // nothing required in Word, because selectionchange is never fired after document close
        }

        public void HandleSelectionCollectionChanged(ContextManagerBase contextManager, ActiveObjectsSelectionChangedArgs e)
        {
            OnWordSelectionChanged(contextManager, e);
        }

        private void OnWordSelectionChanged(ContextManagerBase contextManager, EventArgs e)
        {
            // The cast is unchecked: args is used directly, so this method relies on being called
            // only with ActiveObjectsSelectionChangedArgs.
            ActiveObjectsSelectionChangedArgs args = e as ActiveObjectsSelectionChangedArgs;

            OfficeSelectionInfoBase selectionInfo;
            int count = args.ActiveObjectsInSelection.Count;

            // Determine if multiple objects are selected
            AreMultipleObjectsSelected = count > 1;

            // Exactly one object becomes a Word object selection; zero or several fall back to the
            // original selection, with AreMultipleObjectsSelected telling the two apart.
            if (count == 1)
            {
                selectionInfo = new WordActiveObjectSelectionInfo(args.ActiveObjectsInSelection[0]);
            }
            else
            {
                selectionInfo = args.OriginalSelection;
            }

            // The selection goes through the buffered path on the context manager rather than
            // being raised through ContextSelected.
            contextManager.OnBufferSelectionChanged(this, new SelectionChangedEventArgs(selectionInfo));
        }
    }
}
