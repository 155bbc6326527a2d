/*
 * Keeps a Chrome-style tab strip in step with the Documents collection of the SdmWindowViewModel
 * set as DataContext. Each DocumentViewModel gets one SdmTabItem, recorded in a dictionary so that
 * collection changes can find and update the matching tab. Adds create a tab, removes and resets
 * drop tabs, and a replace swaps the document inside the existing tab. Selection flows both ways:
 * an ActiveDocument change on the view model selects the mapped tab, and a user's tab selection
 * calls ActivateDocument. When a tab raises ContentViewerChanged, its new viewer becomes the
 * displayed content.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Windows;
using ChromeTabs;
using EvtaTra.Utilities;
using BelreVo.Interop.BrowserMp;
using BelreVo.SDM.WPF.ViewModels.Document;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class SdmTabControlHost : ChromeTabControl
    {
        /// <summary>
        /// Each open document maps to exactly one tab. Indexer lookups in RemoveDocument and in the
        /// Replace case throw KeyNotFoundException when a document has no entry.
        /// </summary>
        private readonly Dictionary<DocumentViewModel, SdmTabItem> _documentTabItemMapping =
            new Dictionary<DocumentViewModel, SdmTabItem>();

        private readonly BrowserMpLazyInit _browserMpLazyInit = new BrowserMpLazyInitClass();

        public SdmTabControlHost()
        {
            // Without a normal start no handlers are attached, so the control never reacts to a
            // view model or to tab content changes.
            if (AppEnvironment.IsStartedNormally)
            {
                DataContextChanged += OnDataContextChanged;
                AddHandler(SdmTabItem.ContentViewerChangedEvent, new RoutedEventHandler(OnTabItemContentChanged));
            }
        }

        private SdmWindowViewModel ViewModel
        {
            get { return DataContext as SdmWindowViewModel; }
        }

        private void OnTabItemContentChanged(object sender, RoutedEventArgs routedEventArgs)
        {
            try
            {
                var source = routedEventArgs.OriginalSource as ChromeTabItem;

                if (source != null)
                {
                    // ContentViewerChanged bubbles up from an SdmTabItem whose viewer was
                    // replaced. Copying its Content into SelectedContent makes the visible area
                    // show the new viewer instead of the old one.
                    SelectedContent = source.Content;
                }
            }
            catch (Exception e)
            {
                Logger.LogWarning("Failed to handle tab item content changed event", e);   
            }
        }

        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            var oldViewModel = e.OldValue as SdmWindowViewModel;
            
            // Unhooking the old view model first stops its Documents and property events from
            // still driving this control after the DataContext moves on.
            if (oldViewModel != null)
            {
                UnsubscribeFromViewModelEvents(oldViewModel);
            }
            
            if (ViewModel != null)
            {
                SubscribeToViewModelEvents(ViewModel);
            }
        }

        #region ViewModel/Model

        private void DocumentsOnCollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    foreach (var item in e.NewItems)
                    {
                        var documentViewModel = item as DocumentViewModel;

                        if (documentViewModel == null)
                        {
                            Logger.LogWarning("Unsupported view model for tab item detected.");
                            continue;
                        }
                        
                        AddDocument(documentViewModel);
                    }
                    
                    break;
                case NotifyCollectionChangedAction.Remove:
                    foreach (var item in e.OldItems)
                    {
                        var documentViewModel = item as DocumentViewModel;

                        if (documentViewModel == null)
                        {
                            Logger.LogWarning("Unsupported view model for tab item detected.");
                            continue;
                        }
                        
                        
                        RemoveDocument(documentViewModel);
                    }

                    break;
                case NotifyCollectionChangedAction.Replace:

                    // Only the first old item and the first new item are used, which is the form
                    // an indexed replace on an ObservableCollection produces for one element.
                    var oldDocumentViewModel = e.OldItems[0] as DocumentViewModel;
                    var newDocumentViewModel = e.NewItems[0] as DocumentViewModel;

                    if (oldDocumentViewModel == null)
                    {
                        Logger.LogWarning("Can't get old document view model.");
                        return;
                    }

                    if (newDocumentViewModel == null)
                    {
                        Logger.LogWarning("Can't get new document view model");
                        return;
                    }
                    
                    // The existing tab is kept and re-keyed under the new document, then given
                    // that document through SetDocument, which builds a new viewer and disposes
                    // the old view model.
                    var tabItem = _documentTabItemMapping[oldDocumentViewModel];
                    _documentTabItemMapping.Remove(oldDocumentViewModel);
                    _documentTabItemMapping.Add(newDocumentViewModel, tabItem);
                    tabItem.SetDocument(newDocumentViewModel);

                    break;
                // Move leaves the tabs unchanged; Reset (a cleared collection) removes every tab
                // and mapping.
                case NotifyCollectionChangedAction.Move:
                    break;
                case NotifyCollectionChangedAction.Reset:
                    // The keys are copied first because RemoveDocument removes entries from the
                    // dictionary, and changing it while enumerating its Keys would throw
                    // InvalidOperationException.
                    foreach (var document in new List<DocumentViewModel>(_documentTabItemMapping.Keys))
                    {
                        RemoveDocument(document);
                    }

                    break;
                default:
                    throw new ArgumentOutOfRangeException();
            }
        }

        private void AddDocument(DocumentViewModel document)
        {
            // A new tab gets its document, and with it its viewer, before it is mapped and added
            // to the strip.
            var tabItem = new SdmTabItem();
            tabItem.SetDocument(document);
            _documentTabItemMapping.Add(document, tabItem);
            AddTab(tabItem, true);
        }

        private void RemoveDocument(DocumentViewModel document)
        {
            var tabItem = _documentTabItemMapping[document];
            RemoveTab(tabItem);
            _documentTabItemMapping.Remove(document);
        }

        private void SubscribeToViewModelEvents(SdmWindowViewModel viewModel)
        {
            viewModel.Documents.CollectionChanged += DocumentsOnCollectionChanged;
            viewModel.PropertyChanged += ViewModelOnPropertyChanged;
        }

        private void ViewModelOnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // The ContainsKey check turns an active document that has no mapped tab into a no-op
            // rather than a KeyNotFoundException.
            if (e.PropertyName == "ActiveDocument" && ViewModel.ActiveDocument != null &&
                _documentTabItemMapping.ContainsKey(ViewModel.ActiveDocument))
            {
                ChangeSelectedItem(_documentTabItemMapping[ViewModel.ActiveDocument]);
            }
        }
        
        private void UnsubscribeFromViewModelEvents(SdmWindowViewModel viewModel)
        {
            viewModel.Documents.CollectionChanged -= DocumentsOnCollectionChanged;
            viewModel.PropertyChanged -= ViewModelOnPropertyChanged;
        }
        
        #endregion


        protected override void OnTabSelected(ChromeTabItem item)
        {
            base.OnTabSelected(item);
            
            // Every tab this control creates is an SdmTabItem; any other item is logged and leaves
            // the active document unchanged.
            var commonTabItem = item as SdmTabItem;

            if (commonTabItem == null)
            {
                Logger.LogError("Wrong time of control: not SdmTabItem");
                return;
            }
            
            ViewModel.ActivateDocument(commonTabItem.Document);
        }
    }
}
