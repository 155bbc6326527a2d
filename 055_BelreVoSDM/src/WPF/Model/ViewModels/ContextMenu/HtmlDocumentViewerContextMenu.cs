/*
 * Context menu for the HTML document viewer. Its item list is rebuilt by UpdateContextMenu from
 * HtmlSelectionStateParameters into one of three sets: link actions, text-editing actions, or page
 * actions such as navigation, save and print. Each item is a private nested command class typed on
 * HtmlDocumentViewModel. Link items keep the URL given when the menu was built. The other items
 * act on the document or run commands on its SdmWindowViewModel. Clipboard text is read through
 * Windows Forms during the rebuild, so Paste shows only when the clipboard holds text.
 */
#region

using System.Windows.Forms;
using EvtaTra.Utilities;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.ViewModels.ContextMenu;
using BelreVo.SDM.WPF.ViewModels.Document;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using SDMUtilities.Models;
using SDMUtilities.Utilities;

#endregion

namespace BelreVo.SDM.WPF.Model.ViewModels.ContextMenu
{
    public class HtmlDocumentViewerContextMenu : ContextMenuViewModel
    {
        #region constructors

        public HtmlDocumentViewerContextMenu(SdmWindowViewModel sdmWindowViewModel) : base(sdmWindowViewModel)
        {
        }

        #endregion

        #region properties

        /// <summary>
        /// Reads the Windows Forms clipboard on each access; only non-empty text counts, so
        /// non-text clipboard content is treated as empty.
        /// </summary>
        private bool HasItemsOnClipBoard => !string.IsNullOrEmpty(Clipboard.GetText());

        #endregion

        #region methods

        #region Public Methods

        public void UpdateContextMenu(HtmlSelectionStateParameters parameters)
        {
            // Clearing first keeps items from the previous right-click from piling up, since every
            // branch below only adds.
            Clear();

            // A link selection wins over a text selection; a hyperlink flagged with a blank
            // address falls through to the text or page branches.
            if (parameters.IsSelectionHyperLink && !string.IsNullOrWhiteSpace(parameters.SelectedHyperLink))
            {
                // A JavaScript link enters this branch but adds nothing, so the menu stays empty.
                if (!parameters.IsSelectionJavaScript)
                {
                    Add(new OpenLinkInNewTab(this, parameters.SelectedHyperLink));
                    Add(new OpenLinkInNewWindow(this, parameters.SelectedHyperLink));
                    Add(new CopyLinkAddress(this));
                }
            }
            else if (parameters.IsAnyTextSelected)
            {
                // Cut, and Paste when clipboard text exists, show only inside a text box; Copy is
                // added for any selected text and comes last.
                if (parameters.IsClickedInsideTextBox)
                {
                    Add(new CutText(this));

                    if (HasItemsOnClipBoard)
                    {
                        Add(new PasteText(this));
                    }
                }

                Add(new CopyText(this));
            }
            else
            {
                Add(new NavigateBack(this));
                Add(new NavigateForward(this));
                Add(new Refresh(this));
                Add(new SaveAs(this));
                Add(new Print(this));
                Add(new ViewSource(this));

                // With no selection, Paste is appended after the page actions, and only when the
                // click was in a text box and the clipboard holds text.
                if (HasItemsOnClipBoard && parameters.IsClickedInsideTextBox)
                {
                    Add(new PasteText(this));
                }
            }
        }

        #endregion

        #region Private Classes

        /// <summary>
        /// The base class for any link (hyperlink/javascript) based menu
        /// </summary>
        private abstract class DocumentViewerLinkBasedMenuItem : ContextMenuItemViewModel<HtmlDocumentViewModel>
        {
            #region constructors

            /// <summary>
            /// The link is fixed when the item is built; since UpdateContextMenu creates new items
            /// on each call, it always matches the current selection.
            /// </summary>
            protected DocumentViewerLinkBasedMenuItem(ContextMenuViewModel menu, string link) : base(menu)
            {
                _link = link;
            }

            #endregion

            #region members

            protected readonly string _link;

            #endregion
        }

        private class OpenLinkInNewTab : DocumentViewerLinkBasedMenuItem
        {
            public OpenLinkInNewTab(ContextMenuViewModel menu, string hyperLink) : base(menu, hyperLink)
            {
            }

            #region overrides

            public override string Title => "Open in new tab";

            protected override void ExecuteCommandImpl(HtmlDocumentViewModel parameter)
            {
                UsageLogger.Log(SdmUsageEvent.CML_OpenLinkInNewTab);
                // The document parameter is ignored; the target comes only from the stored link,
                // and the usage event is logged before navigating.
                SdmWindowViewModel.NavigateToUrl(_link, false, false);
            }

            #endregion
        }

        private class OpenLinkInNewWindow : DocumentViewerLinkBasedMenuItem
        {
            public OpenLinkInNewWindow(ContextMenuViewModel menu, string link) : base(menu, link)
            {
            }

            #region overrides

            public override string Title => "Open in new new window";

            protected override void ExecuteCommandImpl(HtmlDocumentViewModel parameter)
            {
                UsageLogger.Log(SdmUsageEvent.CML_OpenLinkInNewwindow);
                // A new main window is created from a MutableDocumentDefinition built on the
                // stored link; the parameter is not used.
                AppEnvironment.Instance.CreateNewSdmMainWindow(new MutableDocumentDefinition(_link));
            }

            #endregion
        }

        private class CutText : ContextMenuItemViewModel<HtmlDocumentViewModel>
        {
            public CutText(ContextMenuViewModel menu) : base(menu)
            {
            }

            #region overrides

            public override string Title => "Cut";

            protected override void ExecuteCommandImpl(HtmlDocumentViewModel parameter)
            {
                // Unlike Copy and Paste, Cut records no usage event.
                parameter.Cut();
            }

            #endregion
        }

        private class CopyText : ContextMenuItemViewModel<HtmlDocumentViewModel>
        {
            public CopyText(ContextMenuViewModel menu) : base(menu)
            {
            }

            #region overrides

            public override string Title => "Copy";

            protected override void ExecuteCommandImpl(HtmlDocumentViewModel parameter)
            {
                // The usage event is logged after Copy, so a failing Copy leaves no event.
                parameter.Copy();
                UsageLogger.Log(SdmUsageEvent.CML_Copy);
            }

            #endregion
        }

        private class PasteText : ContextMenuItemViewModel<HtmlDocumentViewModel>
        {
            public PasteText(ContextMenuViewModel menu) : base(menu)
            {
            }

            #region overrides

            public override string Title => "Paste";

            protected override void ExecuteCommandImpl(HtmlDocumentViewModel parameter)
            {
                parameter.Paste();
                UsageLogger.Log(SdmUsageEvent.CML_Paste);
            }

            #endregion
        }

        private class NavigateBack : ContextMenuItemViewModel<HtmlDocumentViewModel>
        {
            public NavigateBack(ContextMenuViewModel menu) : base(menu)
            {
            }

            #region overrides

            public override string Title => "Back";

            protected override void ExecuteCommandImpl(HtmlDocumentViewModel parameter)
            {
                // Runs the window's back command with a null argument; the document is only used
                // to find its window.
                parameter.SdmWindowViewModel.NavigateBackCommand.Execute(null);
            }

            protected override bool CanExecuteCommandImpl(HtmlDocumentViewModel parameter)
            {
                // The null check must come first because the second part dereferences
                // parameter.SdmWindowViewModel; enablement asks the window's
                // NavigationStackManager about this document.
                return parameter != null && parameter.SdmWindowViewModel.NavigationStackManager.CanNavigateBack(parameter);
            }

            #endregion
        }

        private class NavigateForward : ContextMenuItemViewModel<HtmlDocumentViewModel>
        {
            public NavigateForward(ContextMenuViewModel menu) : base(menu)
            {
            }

            #region overrides

            public override string Title => "Forward";

            protected override void ExecuteCommandImpl(HtmlDocumentViewModel parameter)
            {
                parameter.SdmWindowViewModel.NavigateForwardCommand.Execute(null);
            }

            protected override bool CanExecuteCommandImpl(HtmlDocumentViewModel parameter)
            {
                // Same as Back: null guard first, then the navigation stack decides whether
                // forward is possible for this document.
                return parameter != null && parameter.SdmWindowViewModel.NavigationStackManager.CanNavigateForward(parameter);
            }

            #endregion
        }

        private class Print : ContextMenuItemViewModel<HtmlDocumentViewModel>
        {
            public Print(ContextMenuViewModel menu) : base(menu)
            {
            }

            #region overrides

            public override string Title => "Print";

            protected override void ExecuteCommandImpl(HtmlDocumentViewModel parameter)
            {
                // Print, Refresh and Save as pass null instead of the document, leaving the window
                // command to choose what it acts on.
                parameter.SdmWindowViewModel.PrintActiveDocumentCommand.Execute(null);
            }

            #endregion
        }

        /// <summary>
        /// Does not derive from the link-based base class, so it copies whatever link the document
        /// itself holds rather than a stored URL.
        /// </summary>
        private class CopyLinkAddress : ContextMenuItemViewModel<HtmlDocumentViewModel>
        {
            public CopyLinkAddress(ContextMenuViewModel menu) : base(menu)
            {
            }

            #region overrides

            public override string Title => "Copy link address";

            protected override void ExecuteCommandImpl(HtmlDocumentViewModel parameter)
            {
                parameter.CopyLink();
                UsageLogger.Log(SdmUsageEvent.CML_CopyLink);
            }

            #endregion
        }

        private class Refresh : ContextMenuItemViewModel<HtmlDocumentViewModel>
        {
            public Refresh(ContextMenuViewModel menu) : base(menu)
            {
            }

            #region overrides

            public override string Title => "Refresh";

            protected override void ExecuteCommandImpl(HtmlDocumentViewModel parameter)
            {
                parameter.SdmWindowViewModel.RefreshActiveDocumentCommand.Execute(null);
            }

            #endregion
        }


        private class SaveAs : ContextMenuItemViewModel<HtmlDocumentViewModel>
        {
            public SaveAs(ContextMenuViewModel menu) : base(menu)
            {
            }

            #region overrides

            public override string Title => "Save as";

            protected override void ExecuteCommandImpl(HtmlDocumentViewModel parameter)
            {
                parameter.SdmWindowViewModel.SaveActiveDocumentAsCommand.Execute(null);
            }

            #endregion
        }

        private class ViewSource : ContextMenuItemViewModel<HtmlDocumentViewModel>
        {
            public ViewSource(ContextMenuViewModel menu) : base(menu)
            {
            }

            #region overrides

            public override string Title => "View Source";

            protected override void ExecuteCommandImpl(HtmlDocumentViewModel parameter)
            {
                // The source view is produced by the document; the usage event is logged
                // afterwards.
                parameter.ViewSource();
                UsageLogger.Log(SdmUsageEvent.CML_ViewSource);
            }

            #endregion
        }

        #endregion

        #endregion
    }
}
