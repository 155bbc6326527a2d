/*
 * Keeps back/forward history for each open document tab. Each NavigationStack holds the visited
 * document definitions plus a current index, and is found by comparing its ActiveDocument with ==.
 * PushDocumentIntoStack starts a stack for a document that has none and otherwise pushes onto the
 * matching stack. NavigateBack and NavigateForward build a new view model from a stored definition
 * and swap it into the window's document list. The manager listens to that list: a Replace moves a
 * stack to the new document, and a Remove drops the stack. Stack changes raise
 * NavigationStackChanged.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using EvtaTra.Utilities;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.ViewModels.Document;
using BelreVo.SDM.WPF.ViewModels.Specialized;

namespace BelreVo.SDM.WPF.Manager
{
    public class NavigationStackManager
    {
       
        public class NavigationStack
        {
            private readonly NavigationStackManager _manager;

            public NavigationStack(DocumentViewModel activeDocument, SdmWindowViewModel sdmWindowViewModel, NavigationStackManager manager)
            {
                ActiveDocument = activeDocument;
                // The starting definition becomes entry 0, which is also the current index.
                _docDefinitionHistory.Add(activeDocument.DocumentDefinition.GetCopy());
                _currentStackIndex = 0;
                _sdmWindowViewModel = sdmWindowViewModel;
                _manager = manager;
                // This fires before PushDocumentIntoStack adds the stack to _stacks, so a listener
                // querying CanNavigateBack for this document during the event gets false.
                _manager.OnNavigationStackChanged();
            }

            public DocumentViewModel ActiveDocument { get; private set; }

            public bool CanNavigateBack
            {
                get { return _currentStackIndex > 0; }
            }

            public bool CanNavigateForward
            {
                // Valid indexes run from 0 to Count - 1; forward is possible only when entries
                // exist past the current one.
                get { return _currentStackIndex < _docDefinitionHistory.Count - 1; }
            }

            /// <summary>
            /// Only the view model is swapped; the stored history and index are unchanged.
            /// </summary>
            public void ReplaceActiveDocumet (DocumentViewModel newDoc)
            {
                ActiveDocument = newDoc; 
            }

            /// <summary>
            /// No bounds check is done here; callers must check CanNavigateForward first or the
            /// list indexer throws.
            /// </summary>
            public DocumentViewModel NavigateForward()
            {   
                IDocumentDefinition docDefinition = _docDefinitionHistory[_currentStackIndex + 1];
                // If creating the view model throws, the index has not moved yet, so the stack
                // stays at its old position.
                ActiveDocument = DocumentViewModel.CreateDocumentViewModel(docDefinition, _sdmWindowViewModel, true);
                _currentStackIndex++; 
                _manager.OnNavigationStackChanged();
                return ActiveDocument; 
            }

            public DocumentViewModel NavigateBack()
            {
                IDocumentDefinition docDefinition = _docDefinitionHistory[_currentStackIndex - 1];
                ActiveDocument = DocumentViewModel.CreateDocumentViewModel(docDefinition, _sdmWindowViewModel, true);
                _currentStackIndex--;
                _manager.OnNavigationStackChanged();
                return ActiveDocument;
            }

            public void Push(DocumentViewModel document)
            {
                // A document with the same URL as the current entry is ignored entirely, and
                // ActiveDocument is not updated either.
                if (document.DocumentDefinition.Url.Equals(_docDefinitionHistory[_currentStackIndex].Url)) return; 
                ActiveDocument = document;

                // Drops all forward entries. Example: history A, B, C with index 0 gives i = 3; j
                // runs 1 and 2, removing at index 1 twice and leaving A. Pushing D then gives A, D
                // at index 1.
                for (int i = _docDefinitionHistory.Count, j = _currentStackIndex + 1; j < i; j++)
                {
                    _docDefinitionHistory.RemoveAt(_currentStackIndex + 1);
                }

                _docDefinitionHistory.Add(document.DocumentDefinition.GetCopy());
                _currentStackIndex++;
                _manager.OnNavigationStackChanged();
                Logger.LogDebug($"Pushed document [{document.DocumentDefinition.Url}] into navigation history stack.");
            }

            private readonly List<IDocumentDefinition> _docDefinitionHistory = new List<IDocumentDefinition>();
            private readonly SdmWindowViewModel _sdmWindowViewModel;
            private int _currentStackIndex;
        }

        public NavigationStackManager(SdmWindowViewModel sdmWindowViewModel)
        {
            _sdmWindowViewModel = sdmWindowViewModel; 
            _sdmWindowViewModel.Documents.CollectionChanged += DocumentsOnCollectionChanged; 
        }

        /// <summary>
        /// An existing stack is found only when this exact view model is already its
        /// ActiveDocument, as after a Replace event has moved it, so a new tab document always
        /// starts a fresh stack.
        /// </summary>
        public void PushDocumentIntoStack(DocumentViewModel currentDocument)
        {
            var stack = GetNavigationStack(currentDocument);

            if (stack == null)
            {
                stack = new NavigationStack(currentDocument, _sdmWindowViewModel, this);
                _stacks.Add(stack); 
            }
            else
            {
                stack.Push(currentDocument);
            }
        }

        public bool CanNavigateBack (DocumentViewModel document)
        {
            if (document == null) return false; 

            NavigationStack stack = GetNavigationStack(document); 

            if (stack == null)  return false; 
            return stack.CanNavigateBack;
        }

        public bool CanNavigateForward (DocumentViewModel document)
        {
            if (document == null) return false; 

            NavigationStack stack = GetNavigationStack(document); 

            if (stack == null) return false; 

            return stack.CanNavigateForward; 
        }

        public DocumentViewModel NavigateForward(DocumentViewModel document)
        {
            if (!CanNavigateForward(document))
            {
                Logger.LogError("Trying to navigate forward when it is not possible to do so. Consider UI logic error.");
                return null;
            }

            DocumentViewModel newDocument = GetNavigationStack(document).NavigateForward(); 
            // The stack already points at newDocument. If ReplaceDocument raises a Replace change,
            // the handler finds no stack for the old document and takes the already-handled
            // branch.
            _sdmWindowViewModel.ReplaceDocument(document, newDocument);

            return newDocument;  
        }

        public DocumentViewModel NavigateBack(DocumentViewModel document)
        {
            if (!CanNavigateBack(document))
            {
                Logger.LogError("Trying to navigate back when it is not possible to do so. Consider UI logic error");
                return null;
            }

            DocumentViewModel newDocument = GetNavigationStack(document).NavigateBack(); 

            _sdmWindowViewModel.ReplaceDocument(document, newDocument);

            return newDocument; 
        }

        public event EventHandler NavigationStackChanged;

        private void OnNavigationStackChanged()
        {
            NavigationStackChanged?.Invoke(this, EventArgs.Empty); 
        }

        /// <summary>
        /// Only Remove and Replace actions are acted on; other actions pass through, and any
        /// exception is logged and swallowed.
        /// </summary>
        private void DocumentsOnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {

            try
            {
                switch (e.Action)
                {
                    case NotifyCollectionChangedAction.Remove:
                        if (e.OldItems == null || e.OldItems.Count == 0)
                        {
                            Logger.LogError("Empty old items in the event args. Navigation stack will not be removed.");
                            return; 
                        }

                        // Only the first removed item is used, so in a multi-item removal the
                        // other documents keep their stacks.
                        DocumentViewModel document = e.OldItems[0] as DocumentViewModel;

                        // Execution continues with a null document. The lookup then matches only a
                        // stack whose ActiveDocument is null, and removing a null result leaves
                        // the list unchanged.
                        if (document == null)
                        {
                            Logger.LogError("Wrong data in the new items of the event args.");
                        }

                       NavigationStack stack = GetNavigationStack(document);
                        _stacks.Remove(stack);

                        break;

                    case NotifyCollectionChangedAction.Replace:
                        // OldItems and NewItems are read without null checks; a failure here lands
                        // in the catch below.
                        DocumentViewModel oldDoc = e.OldItems[0] as DocumentViewModel;
                        DocumentViewModel newDoc = e.NewItems[0] as DocumentViewModel; 

                        NavigationStack navigationStack = GetNavigationStack(oldDoc); 
                        
                        // With no stack for the old document, there are three outcomes: the new
                        // document already owns a stack (a Navigate call did the swap), an
                        // HTML-to-PDF redirect of the same trimmed URL, or an unexpected miss.
                        // Each outcome is only logged.
                        if (navigationStack == null)
                        {
                            // check if the replacing was caused by html -> pdf redirection.
                            if (GetNavigationStack(newDoc) != null)
                            {
                                Logger.LogDebug("Ignoring the documents collection changed event because it's already handled by the navigation stack.");
                            }
                            else if (oldDoc is HtmlDocumentViewModel && newDoc is PdfiumDocumentViewModel &&
                                oldDoc.DocumentDefinition.Url.Trim().Equals(newDoc.DocumentDefinition.Url.Trim()))
                            {
                                Logger.LogError("The replace operation was caused by HTML->PDF redirection. No navigation stack is available.");
                            }
                            else
                            {
                                Logger.LogError("Failed to obtain the stack from old document.");
                            }

                            return; 
                        }

                        navigationStack.ReplaceActiveDocumet(newDoc);

                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
          
        }

        private NavigationStack GetNavigationStack(DocumentViewModel activeDocument)
        {
            // Returns null when no stack's ActiveDocument matches.
            return _stacks.FirstOrDefault(stack => stack.ActiveDocument == activeDocument); 
        }
          
        private readonly List<NavigationStack> _stacks = new List<NavigationStack>();
        private readonly SdmWindowViewModel _sdmWindowViewModel; 
    }
}
