/*
 * Tab that shows one DocumentViewModel through a viewer chosen by the model's runtime type.
 * SetDocument creates the viewer, installs it as Content and makes the model the DataContext. It
 * then raises the bubbling ContentViewerChanged routed event so the hosting tab control can
 * refresh its displayed content, and finally disposes the previous model. A click on the template
 * button named BtnCloseTab asks the document's window view model to close the document.
 */
using System.Windows;
using System.Windows.Controls.Primitives;
using ChromeTabs;
using EvtaTra.Utilities;
using BelreVo.SDM.WPF.Controls.Document;
using BelreVo.SDM.WPF.ViewModels.Document;
using SDMUtilities.Utilities;
using Application = System.Windows.Application;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class SdmTabItem : ChromeTabItem
    {
        static SdmTabItem()
        {
            // When the app has not started normally the event is not registered, and
            // ContentViewerChangedEvent stays null.
            if (!AppEnvironment.IsStartedNormally)
            {
                return;
            }

            ContentViewerChangedEvent =
                EventManager.RegisterRoutedEvent("ContentViewerChanged", RoutingStrategy.Bubble,
                    typeof (RoutedEventHandler), typeof (RoutedEventArgs));
        }

        public SdmTabItem()
        {
            if (!AppEnvironment.IsStartedNormally)
            {
                return;
            }

            // The SdmTabItem_Default application resource replaces the default style when it is
            // found and is a Style; otherwise the tab keeps its current style.
            var defaultStyle = Application.Current.TryFindResource("SdmTabItem_Default") as Style;

            if (defaultStyle != null)
            {
                Style = defaultStyle;
            }

            // Click bubbles from any button in the template, so one handler here serves them all
            // and dispatches by the button's Name.
            AddHandler(ButtonBase.ClickEvent, new RoutedEventHandler(OnButtonClicked));
        }

        public DocumentViewer DocumentViewer { get; private set; }

        public DocumentViewModel Document { get; private set; }

        private void OnButtonClicked(object sender, RoutedEventArgs routedEventArgs)
        {
            var source = routedEventArgs.OriginalSource as ButtonBase;
            if (source == null)
            {
                Logger.LogWarning("Failed to obtain button base as event source");
                return;
            }
            
            if (source.Name == "BtnCloseTab")
            {
                OnBtnCloseTabClicked();
            }
        }

        private void OnBtnCloseTabClicked()
        {
            Document.SdmWindowViewModel.CloseDocument(Document, false);
        }

        public void SetDocument(DocumentViewModel document)
        {
            var oldDocumentViewModel = Document;
            
            Document = document;
            
            // The checks run in this order and the first match wins; ViewOnlyDocumentViewModel is
            // shown with HomePageViewer.
            if (document is HtmlDocumentViewModel)
            {
                Logger.LogDebug("Creating tab for HTML document.");
                DocumentViewer = new HtmlDocumentViewer(document);
            }
            else if (document is CefHtmlDocumentViewModel)
            {
                Logger.LogDebug("Creating tab for CEF HTML document.");

                DocumentViewer = new CefHtmlDocumentViewer(document);
            }
            else if (document is PdfiumDocumentViewModel)
            {
                Logger.LogDebug("Creating tab for PDF document.");

                DocumentViewer = new PdfiumDocumentViewer(document);
            }
            else if (document is ViewOnlyDocumentViewModel)
            {
                Logger.LogDebug("Creating tab for Northwind view only document");
                DocumentViewer = new HomePageViewer(document);
            }
            else
            {
                // An unsupported model is logged, and the method returns before Content,
                // DataContext or the event are changed, so the previous model is not disposed.
                Logger.LogError("Unsupported document view model passed in. Stopping tab creation.");
                return;
            }

            Content = DocumentViewer;

            DataContext = Document;

            OnViewerChanged();

            if (oldDocumentViewModel != null)
            {
                // The old model is disposed only after the new viewer is installed and announced,
                // and this step is skipped on the first call, when there was no old model.
                oldDocumentViewModel.Dispose();   
            }
        }
        
        public static readonly RoutedEvent ContentViewerChangedEvent;
        
        public event RoutedEventHandler ContentViewerChanged
        {
            add { AddHandler(ContentViewerChangedEvent, value); }
            remove { RemoveHandler(ContentViewerChangedEvent, value); }
        }
        
        protected virtual void OnViewerChanged()
        {
            RaiseEvent(new RoutedEventArgs(ContentViewerChangedEvent, this));
        } 
    }
}
