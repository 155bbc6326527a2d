/*
 * Shows a PDF document in a Pdfium-based viewer and turns mouse and keyboard input into text or
 * table selections that can be copied or sent out as link sources. The bound PdfiumDocumentViewer
 * supplies page text, table detection and highlighting, and the inner SdmPdfiumViewer raises the
 * mouse and key events hooked here. A SelectionSession runs from MouseDown to MouseUp, and the
 * navigation mode (None, FreeSelect or Table) decides how clicks, arrows and Esc behave.
 * SelectedTextExtent is the shared state read by copy, send-source, culture guessing and the
 * IPdfLinkable members. Per-page text data is cached on first use, and disposal is posted to the
 * main dispatcher. A nested searching view model keeps one highlight per search hit and cycles the
 * current one.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Windows.Threading;
using PdfiumViewer;
using Point = System.Drawing.Point;
using System.Windows.Input;
using EvtaTra.Utilities;
using DMUtilities;
using BelreVo.SDM.BeldeRix;
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.Lib.Utilities;
using BelreVo.SDM.Pdf.SdmPdfium;
using BelreVo.SDM.WPF.Controls.Document;
using BelreVo.SDM.WPF.Events;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.Model.Interface;
using BelreVo.SDM.WPF.Model.ViewModels.ContextMenu;
using BelreVo.SDM.WPF.ViewModels.ContextMenu;
using BelreVo.SDM.WPF.ViewModels.Specialized;
using SDMUtilities.Models;
using SDMUtilities.Properties;
using SDMUtilities.Utilities;
using PerformanceLogger = SDMUtilities.Utilities.PerformanceLogger;
using Clipboard = System.Windows.Forms.Clipboard;
using KeyEventArgs = System.Windows.Forms.KeyEventArgs;
using Rect = BelreVo.SDM.Lib.Models.Rect;


namespace BelreVo.SDM.WPF.ViewModels.Document
{
    public sealed class PdfiumDocumentViewModel : DocumentViewModel, IKeyValidator, IPdfLinkable
    {
        #region Private variables and References

        /// <summary>
        /// Cache of processed page data keyed by zero-based page index. GetSdmPdfPage fills it on
        /// first request, and nothing in this class removes entries.
        /// </summary>
        private readonly Dictionary<int, SdmPdfPage> _pageNumberTextExtentsMapping = new Dictionary<int, SdmPdfPage>();
        /// <summary>
        /// Extents under the pointer at the last hover highlight. OnMouseMoved compares new hits
        /// against this list so that moving within the same word does not redraw the hover.
        /// </summary>
        private IList<TextExtent> _hoveredBlocks;
        private readonly ContextMenuViewModel _contextMenuViewModel;
        private TextExtent _selectedTextExtent;
        private string _diagnostics;
        /// <summary>
        /// Highlight ids returned by HighlightRect for the debug all-lines overlay. They are kept
        /// so the overlay can be removed before it is redrawn for another page or rotation.
        /// </summary>
        private List<int> _highlightedRects;
        private SelectionSession _selection;
        /// <summary>
        /// Page and rotation the debug overlay was last drawn for. The value -1 matches no real
        /// page or rotation, so the first request always draws.
        /// </summary>
        private int _lastHighlightedPage = -1;
        private int _lastHighlightedRotation = -1;
        /// <summary>
        /// Table extent built from the highlighted table XML. It is reset to TextExtent.Null by
        /// ClearDataHighlights.
        /// </summary>
        private TextExtent HighlightedTextExtent { get; set; }

        /// <summary>
        /// Null until a viewer of this concrete type is bound. Many members below dereference it
        /// without a check, so they need a bound viewer.
        /// </summary>
        private PdfiumDocumentViewer PdfViewer => DocumentViewer as PdfiumDocumentViewer;
        private SdmPdfiumViewer ActiveXPdfViewer => PdfViewer?.ActiveXPdfViewer;

        /// <summary>
        /// XML of the table the viewer currently highlights, or null without a viewer. TextExtent
        /// instances built from it carry the table's page number and rotation.
        /// </summary>
        private string CurrentHighlightedTableXmlString => PdfViewer?.GetHighlightedTableInXmlString();

        /// <summary>
        /// Each assignment also mirrors the text into SelectedText (null for a null extent) and
        /// asks WPF to requery commands, so command availability follows the selection. Assign
        /// through this property rather than the field.
        /// </summary>
        private TextExtent SelectedTextExtent
        {
            get => _selectedTextExtent;
            set
            {
                _selectedTextExtent = value;
                SelectedText = value == null ? null : value.Text;
                CommandManager.InvalidateRequerySuggested();
            }
        }

        #endregion

        #region Constructor

        /// <summary>
        /// Runs once before the type is first used, so the native Pdfium library is loaded before
        /// any viewer or page call.
        /// </summary>
        static PdfiumDocumentViewModel()
        {
            PdfiumUtilities.EnsurePdfiumDllLoaded();
        }

        /// <summary>
        /// Builds the context menu, the export controller (given a port initialised with this
        /// instance's hash code), the searcher and the navigator. The viewer itself is attached
        /// later, in BindToDocumentViewer.
        /// </summary>
        public PdfiumDocumentViewModel(SdmWindowViewModel sdmWindowViewModel, IDocumentDefinition documentDefinition)
            : base(sdmWindowViewModel, documentDefinition)
        {
            _contextMenuViewModel = new PdfDocumentViewerContextMenu(SdmWindowViewModel);

            var port = new DMBHO();
            port.Init(null, GetHashCode());
            ExportingController = new PdfExportingController(sdmWindowViewModel, this, port);

            Searcher = new PdfiumSearchingViewModel(this);

            Navigator = new PdfiumNavigationViewModel(this);
        }

        /// <summary>
        /// Wraps a bare URL in a mutable PDF document definition and defers to the main
        /// constructor.
        /// </summary>
        public PdfiumDocumentViewModel(SdmWindowViewModel sdmWindowViewModel, string url)
            : this(sdmWindowViewModel, new MutableDocumentDefinition(DocumentType.PDF, url))
        {
        }

        #endregion

        #region Public interface

        /// <summary>
        /// The page count comes from the loaded document, so bindings to NumberOfPages are
        /// refreshed once loading work finishes.
        /// </summary>
        protected override void OnWorkloadFinished()
        {
            base.OnWorkloadFinished();
            OnPropertyChanged(nameof(NumberOfPages));
        }

        public override ContextMenuViewModel ContextMenuViewModel => _contextMenuViewModel;

        public override bool SupportsLinking => true;

        /// <summary>
        /// True in table mode when the viewer has a highlighted table (non-empty XML), or in
        /// free-select mode when a non-empty extent is selected. In None mode it is always false.
        /// The &amp;&amp; operators bind tighter than ||, which gives the two separate cases.
        /// </summary>
        public override bool IsAnyTextRangeSelected =>
            IsInTableMode && !string.IsNullOrEmpty(CurrentHighlightedTableXmlString) ||
            IsInFreeSelectMode && !TextExtent.IsNullOrEmpty(SelectedTextExtent);

        public override bool IsInInputMode => false;

        #region Rotating and zooming

        public void RotateCounterClockwise()
        {
            ActiveXPdfViewer.RotateLeft();
        }

        public void RotateClockwise()
        {
            ActiveXPdfViewer.RotateRight();
        }

        public void ZoomIn()
        {
            ActiveXPdfViewer.ZoomIn();
        }

        public void ZoomOut()
        {
            ActiveXPdfViewer.ZoomOut();
        }

        /// <summary>
        /// Remembers the page before switching zoom mode and resetting the zoom factor to 1, then
        /// restores it, so the view stays on the same page after the relayout.
        /// </summary>
        public void SetZoomMode(PdfViewerZoomMode zoom)
        {
            var page = ActiveXPdfViewer.Page;
            ActiveXPdfViewer.ZoomMode = zoom;
            ActiveXPdfViewer.Zoom = 1;
            ActiveXPdfViewer.Page = page;
        }

        /// <summary>
        /// Reads as 100 when no viewer is bound. A write without a viewer is dropped.
        /// </summary>
        public int ZoomPercent
        {
            get => PdfViewer?.Zoom ?? 100;
            set
            {
                if (PdfViewer != null)
                {
                    PdfViewer.Zoom = value;
                }
            }
        }

        #endregion

        #region Pages handling

        /// <summary>
        /// The viewer counts pages from 0 and the UI from 1, so viewer page 2 reads as 3. Without a
        /// viewer it reads as 1. The setter has no null check and needs a bound viewer.
        /// </summary>
        public int CurrentPage
        {
            get => PdfViewer != null ? PdfViewer.CurrentPage + 1 : 1;
            set { PdfViewer.CurrentPage = value - 1; } // UI display #1 based
        }

        /// <summary>
        /// Reads as 0 until a viewer is bound.
        /// </summary>
        public int NumberOfPages => PdfViewer?.NumPages ?? 0;

        #endregion

        #region Commands

        /// <summary>
        /// Events are hooked only after the base binding, so PdfViewer resolves to the newly bound
        /// viewer.
        /// </summary>
        public override void BindToDocumentViewer(DocumentViewer viewer)
        {
            base.BindToDocumentViewer(viewer);
            HookPdfEvents();
        }

        /// <summary>
        /// Paste is not supported for PDFs, so the request is only logged as a warning.
        /// </summary>
        public override void Paste()
        {
            LogUnsupportedCommand();
        }

        /// <summary>
        /// Cut is not supported for PDFs, so the request is only logged as a warning.
        /// </summary>
        public override void Cut()
        {
            LogUnsupportedCommand();
        }

        /// <summary>
        /// Acts only in free-select mode with non-empty selected text. A clipboard failure, for
        /// example when another process holds the clipboard, is logged as a warning and is not
        /// rethrown.
        /// </summary>
        public override void Copy()
        {
            try
            {
                if (!IsInFreeSelectMode || string.IsNullOrEmpty(SelectedText))
                {
                    return;
                }

                Clipboard.SetText(SelectedText);
                UsageLogger.Log("PdfCopy", SdmUsageSource.ProgramAreaContextMenu);
            }
            catch (Exception ex)
            {
                Logger.LogWarning("Failed to copy selected text", ex);
            }
        }

        /// <summary>
        /// Copying a link is not offered for this document type, so the request is only logged.
        /// </summary>
        public override void CopyLink()
        {
            LogUnsupportedCommand();
        }

        /// <summary>
        /// Reloads the document from the definition's URL in the bound viewer.
        /// </summary>
        public override void RefreshDocument()
        {
            PdfViewer.Navigate(DocumentDefinition.Url, true);
        }

        /// <summary>
        /// Proposes the document title as the file name and only saves when the dialog returns OK,
        /// so a cancelled dialog changes nothing.
        /// </summary>
        public override void SaveAs()
        {
            var saveFileDialog = new SaveFileDialog
            {
                FileName = DocumentDefinition.Title,
                DefaultExt = ".pdf",
                Filter = "PDF documents (.pdf)|*.pdf"
            };

            if (saveFileDialog.ShowDialog() == DialogResult.OK)
            {
                PdfViewer.SaveAs(saveFileDialog.FileName);
            }
        }

        public override void Print()
        {
            PdfViewer.Print();
        }

        /// <summary>
        /// Toggles the searcher's search mode. Without a searcher nothing happens.
        /// </summary>
        public override void ShowFindDialog()
        {
            if (this != null)
            {
                Searcher?.ToggleSearchMode();
            }
        }

        #endregion

        #region Service-Specific

        /// <summary>
        /// Link navigation is held back until a viewer is bound.
        /// </summary>
        protected override bool IsReadyForNavigatingLinks => PdfViewer != null;

        /// <summary>
        /// A link that carries page, scroll and zoom values restores that exact view. Otherwise the
        /// stored source selection is rebuilt on the page.
        /// </summary>
        protected override void NavigateLinkImpl(LinkNavigateEventArgs args)
        {
            if (args.HasPageScrollZoomArgs)
            {
                ScrollAndZoom(args);
            }
            else
            {
                NavigateToSource(args.GetSource());
            }
        }

        /// <summary>
        /// Builds a 1x1 rectangle at the saved scroll point so that ScrollIntoView brings that
        /// point into view, then applies the saved zoom. For example, scroll (100, 200) on page 3
        /// gives the rectangle (100, 200)-(101, 201) on page 3.
        /// </summary>
        private void ScrollAndZoom(LinkNavigateEventArgs args)
        {
            EnterFreeSelectMode(false);

            var rect = new PageRect(args.PdfScrollX, args.PdfScrollY, args.PdfScrollX + 1, args.PdfScrollY + 1,
                args.PdfPage);
            PdfViewer.ScrollIntoView(rect);
            PdfViewer.Zoom = args.PdfZoomLevel;
        }

        /// <summary>
        /// The two selection modes match the ones set in CreatePdfSourceToSend: a FlowingTextExtent
        /// was sent as FreeSelection, and any other extent as WordSelection.
        /// </summary>
        private void NavigateToSource(SourceWrapper source)
        {
            EnterFreeSelectMode(false);

            switch (source.PDFSelectionMode)
            {
                // Word selection looks for a processed extent on the page that IsInside relates to
                // the stored rectangle, so the selection uses current page data. It falls back to
                // an extent built from the stored values when the page can't be loaded or nothing
                // matches.
                case DMLinkLibB.iSource.SelectionMode.WordSelection:
                    var pageRect = new PageRect(source.PDFRectLeft, source.PDFRectTop, source.PDFRectRight,
                        source.PDFRectBottom, source.PDFPageNumber);
                    var linked = new TextExtent(source.Text, pageRect, source.PDFRectRotation);
                    var matched = GetMatchingTextExtent(linked);

                    SelectBlock(matched ?? linked);
                    break;

                // Free selection reruns the text selection between the stored corners, highlights
                // the resulting rectangles and stores a FlowingTextExtent, so sending it again
                // keeps FreeSelection mode.
                case DMLinkLibB.iSource.SelectionMode.FreeSelection:
                    var start = new Point(source.PDFRectLeft, source.PDFRectTop);
                    var end = new Point(source.PDFRectRight, source.PDFRectBottom);

                    var selectionResult = PdfViewer.GetSdmPdfPage(source.PDFPageNumber).GetTextSelection(start, end);
                    HighlightBlocks(selectionResult.SelectedPageRects, BorderFillColor.SelectionColor);

                    SelectedTextExtent = new FlowingTextExtent(selectionResult.Text, start, end,
                        source.PDFPageNumber, source.PDFRectRotation);
                    break;

                default:
                    // Any other mode ends the navigation with an exception.
                    throw new InvalidOperationException("Unrecognized SelectionMode");
            }
        }
        #endregion

    #region Keyboard event handlers

    /// <summary>
    /// In table mode the arrows move between tables or into a table. In free-select mode they move
    /// between words or cells. In None mode they are ignored.
    /// </summary>
    protected override void HandleArrowKeyNavigate(KeyEventArgs e, bool isCtrlDown)
        {
            switch (CurrentNavigationMode)
            {
                case NavigationMode.TableMode:
                    UsageLogger.Log(SdmUsageEvent.KeyboardTableNavigation);
                    TableModeArrowKeyNavigate(e);
                    break;
                case NavigationMode.FreeSelectMode:
                    UsageLogger.Log(SdmUsageEvent.KeyboardTableNavigation);
                    TextModeArrowKeyNavigate(e);
                    break;
                default:
                    break;
            }
        }

        #endregion

        #region Navigation modes handling

        /// <summary>
        /// Row mode is not offered for PDFs. Returning false reports that the mode was not entered.
        /// </summary>
        protected override bool EnterRowModeImpl()
        {
            return false;
        }

        /// <summary>
        /// Column mode is not offered for PDFs. Returning false reports that the mode was not
        /// entered.
        /// </summary>
        protected override bool EnterColumnModeImpl()
        {
            return false;
        }

        /// <summary>
        /// Searches for the first table from page 0 using the keyword settings. The mode changes
        /// only when a table is found.
        /// </summary>
        private bool EnterTableModeFromNoneMode()
        {
            if (PdfViewer.FirstTable(0, Settings.ShouldSearchTableWithKeywords, Settings.TableSearchKeywords, true))
            {
                CurrentNavigationMode = NavigationMode.TableMode;
                return true;
            }
            return false;
        }

        /// <summary>
        /// First tries the table that contains the current selection. If there is none and the
        /// caller allows it, it searches from the current page and then from page 0, with the last
        /// argument set to false on the second try. A found table is highlighted, selected and
        /// scrolled into view.
        /// </summary>
        private bool EnterTableModeFromCellMode(bool shouldTryWithFirstTable)
        {
            var anyTablesFound = false;
            if (!TextExtent.IsNullOrEmpty(SelectedTextExtent) &&
                PdfViewer.HighlightCurrentCellTable(SelectedTextExtent.PageNumber, SelectedTextExtent))
            {
                anyTablesFound = true;
                CurrentNavigationMode = NavigationMode.TableMode;
            }
            else if (shouldTryWithFirstTable)
            {
                // The || stops after the first successful search, so the search from page 0 runs
                // only when the current page gives no table.
                anyTablesFound = PdfViewer.TryFindFirstTable(PdfViewer.CurrentPage, Settings.ShouldSearchTableWithKeywords, Settings.TableSearchKeywords, true) ||
                                 PdfViewer.TryFindFirstTable(0, Settings.ShouldSearchTableWithKeywords, Settings.TableSearchKeywords, false);
                if (anyTablesFound)
                {
                    HighlightAndSelectAccordingToCurrentXml(scroll: true);
                    CurrentNavigationMode = NavigationMode.TableMode;
                }
            }
            return anyTablesFound;
        }

        /// <summary>
        /// When a next table exists it is highlighted and selected, and going back is enabled.
        /// Otherwise a message is shown and going forward is disabled. In both cases focus returns
        /// to the viewer, so later keys still reach it.
        /// </summary>
        public override void NextTableImpl()
        {
            if (NextImportantPdfTable())
            {
                HighlightAndSelectAccordingToCurrentXml(scroll: true);
                CanNavigateToPreviousElement = true;
                OnDocumentSelectionChanged();
            }
            else
            {
                AppEnvironment.Instance.ShowMessage(Resource.NoAdditionalTableFoundMessage);
                CanNavigateToNextElement = false;
            }
            FocusOnDocumentViewer();
        }

        /// <summary>
        /// Mirror of NextTableImpl: on success forward navigation is re-enabled, and on failure
        /// backward navigation is disabled.
        /// </summary>
        public override void PreviousTableImpl()
        {
            if (PreviousImportantPdfTable())
            {
                HighlightAndSelectAccordingToCurrentXml(scroll: true);
                CanNavigateToNextElement = true;
                OnDocumentSelectionChanged();
            }
            else
            {
                AppEnvironment.Instance.ShowMessage(Resource.NoAdditionalTableFoundMessage);
                CanNavigateToPreviousElement = false;
            }
            FocusOnDocumentViewer();
        }

        /// <summary>
        /// Only None and free-select modes can enter table mode. Any other mode, table mode
        /// included, reports that no table was found. On failure highlights are cleared and a
        /// message is shown. On success listeners are told and the table is scrolled into view.
        /// </summary>
        protected override void EnterTableModeImpl(bool shouldTryWithFirstTable, out bool anyTablesFound)
        {
            switch (CurrentNavigationMode)
            {
                case NavigationMode.None:
                    anyTablesFound = EnterTableModeFromNoneMode();
                    if (!anyTablesFound)
                    {
                        ClearDataHighlights();
                        AppEnvironment.Instance.ShowMessage(Resource.NoTableFoundMessage);
                    }
                    break;

                case NavigationMode.FreeSelectMode:
                    anyTablesFound = EnterTableModeFromCellMode(shouldTryWithFirstTable);
                    if (!anyTablesFound)
                    {
                        ClearDataHighlights();
                        // The general no-table message is used when the search could fall back to
                        // the first table. Otherwise the message says that no table was found from
                        // the selection.
                        var message = shouldTryWithFirstTable
                            ? Resource.NoTableFoundMessage
                            : Resource.NoTableFromSelectionFoundMessage;
                        AppEnvironment.Instance.ShowMessage(message);
                    }
                    break;

                default:
                    anyTablesFound = false;
                    break;
            }

            if (anyTablesFound)
            {
                OnDocumentSelectionChanged();
                var tableXml = PdfViewer.GetHighlightedTableInXmlString();
                PdfViewer.ScrollIntoView(new TextExtent(tableXml));
            }
        }

        /// <summary>
        /// Highlighted and selected extent become the same table extent, so sending the source
        /// exports the whole table.
        /// </summary>
        private void HighlightAndSelectAccordingToCurrentXml(bool scroll)
        {
            HighlightedTextExtent = new TextExtent(CurrentHighlightedTableXmlString);
            SelectedTextExtent = HighlightedTextExtent;

            if (scroll)
            {
                ScrollTextExtentIntoView(HighlightedTextExtent);
            }
        }

        /// <summary>
        /// The true flag asks the viewer for the following table, with the same keyword filtering
        /// used when table mode is entered.
        /// </summary>
        private bool NextImportantPdfTable()
        {
            return PdfViewer.NextTable(true, Settings.ShouldSearchTableWithKeywords, Settings.TableSearchKeywords);
        }

        /// <summary>
        /// Same call as NextImportantPdfTable with the direction flag set to false.
        /// </summary>
        private bool PreviousImportantPdfTable()
        {
            return PdfViewer.NextTable(false, Settings.ShouldSearchTableWithKeywords, Settings.TableSearchKeywords);
        }

        /// <summary>
        /// The selection is set to TextExtent.Null rather than null, so IsNullOrEmpty checks and
        /// property access on it keep working.
        /// </summary>
        protected override void EnterFreeSelectModeImpl()
        {
            ClearDataHighlights();
            SelectedTextExtent = TextExtent.Null;
            CurrentNavigationMode = NavigationMode.FreeSelectMode;
        }

        /// <summary>
        /// View-only mode drops every data highlight and returns to navigation mode None.
        /// </summary>
        protected override void EnterViewOnlyModeImpl()
        {
            ClearDataHighlights();
            CurrentNavigationMode = NavigationMode.None;
        }

        #endregion

        #region Diagnostics Tools

        /// <summary>
        /// Works on the viewer's current page, whatever the method name suggests. When the path is
        /// empty or not an existing directory, the files go to the root of drive C. The progress
        /// bar and the timing log are disposed when the method exits.
        /// </summary>
        public void SaveFirstPageToXml(string path)
        {
            using (AppEnvironment.Instance.ShowAsyncProgressBar())
            {
                var currentPage = ActiveXPdfViewer.GetCurrentPageNumber();
                using (new PerformanceLogger("XML Serializing for page: " + currentPage))
                {
                    var textExtents = GetSdmPdfPage(currentPage);
                    if (textExtents != null)
                    {
                        if (string.IsNullOrEmpty(path) || !System.IO.Directory.Exists(path))
                        {
                            path = "C:\\";
                        }
                        textExtents.OutputXmlFiles(path);
                    }
                }
            }
        }

        /// <summary>
        /// Debug aid that outlines the rectangle of every word on the current page in dark red.
        /// </summary>
        public void HighlightAllRectOnFirstVisiblePage()
        {
            OutlineSdmPageRects(o => o.GetAllWordsRects(), Color.DarkRed);
        }

        /// <summary>
        /// Debug aid that outlines the rectangle of every text line on the current page in forest
        /// green.
        /// </summary>
        public void ShowLines()
        {
            OutlineSdmPageRects(o => o.GetAllLinesRects(), Color.ForestGreen);
        }

        /// <summary>
        /// Wraps each rectangle as an empty-text extent on the current page with rotation 0 and
        /// draws half-transparent (alpha 128) border-only outlines. Existing highlights are kept
        /// and the view scrolls to the first rectangle.
        /// </summary>
        private void OutlineSdmPageRects(Func<SdmPdfPage, IList<Rect>> SdmPageFunction, Color color)
        {
            var pageNumber = PdfViewer.CurrentPage;
            var textExtents = PdfViewer.GetSdmPdfPage(pageNumber);
            var wordExtents = SdmPageFunction(textExtents).Select(rect => new TextExtent("", new PageRect(rect, pageNumber), 0)).ToList();
            HighlightBlocks(wordExtents, new BorderOnlyColor(Color.FromArgb(128, color)), shouldRemoveHighlights: false);
        }

        /// <summary>
        /// Converts the mouse point to PDF coordinates, and to unrotated coordinates only when a
        /// document is loaded, the point is non-empty and the page is valid. In every other case
        /// the unrotated part shows 0.0, 0.0. The result looks like "PDF: 12.5, 300.0  [Unrot:
        /// 12.5,300.0]     Mouse: 40, 80".
        /// </summary>
        private void UpdateCoordinateDiagnostics(Point mouseCoords)
        {
            var ptPdf = ActiveXPdfViewer.PointToPdf(mouseCoords);
            var ptPdfVal = ptPdf.Location;
            var ptUnRotated = (ActiveXPdfViewer?.Document == null) || (ptPdfVal == PointF.Empty) || (ptPdf.Page == -1)
                ? PointF.Empty
                : ActiveXPdfViewer.UnRotate(ptPdf.Page, ptPdfVal);

            CoordinateDiagnostics = $"PDF: {ptPdfVal.X:0.0}, {ptPdfVal.Y:0.0}" +
                                    $"  [Unrot: {ptUnRotated.X:0.0},{ptUnRotated.Y:0.0}]" +
                                    $"     Mouse: {mouseCoords.X}, {mouseCoords.Y}";
        }

        /// <summary>
        /// The setter raises PropertyChanged so the diagnostics text in the UI follows the mouse.
        /// </summary>
        public override string CoordinateDiagnostics
        {
            get => _diagnostics;
            set
            {
                _diagnostics = value;
                OnPropertyChanged(nameof(CoordinateDiagnostics));
            }
        }

        /// <summary>
        /// Shown only when the debug setting for PDF diagnostics is on.
        /// </summary>
        public override bool ShouldShowCoordinates => DebugSettings.ShowPdfDiagnostics;

        /// <summary>
        /// Debug routine that reports each step in a message box: it finds the first table from
        /// page 0 without keyword filtering, parses table info for page 0, and then checks that the
        /// highlighted table XML is not empty.
        /// </summary>
        public void TestTableXml()
        {
            MessageBox.Show(@"Calling FirstTable()");
            if (!PdfViewer.FirstTable(0, false, Settings.TableSearchKeywords, false))
            {
                MessageBox.Show(@"Next table call failed.");
                return;
            }

            var curPage = GetSdmPdfPage(0);

            MessageBox.Show(@"Calling parse table data");
            curPage.ParseTableInfoIfNecessary();

            MessageBox.Show(@"Calling GetHighlightedTableInXmlString");
            if (string.IsNullOrEmpty(PdfViewer.GetHighlightedTableInXmlString()))
            {
                MessageBox.Show(@"GetHighlightedTableInXmlString returned empty XML");
            }
        }

        /// <summary>
        /// Loads the file straight into the viewer, without changing the document definition.
        /// </summary>
        public void TestOpenFile(string path)
        {
            PdfViewer.LoadDocument(path);
        }

        #endregion
        #endregion

        #region Private methods   

        /// <summary>
        /// Sends the current selection with an empty first argument. The allTheWay flag is passed
        /// through unchanged.
        /// </summary>
        protected override void SendSourceImpl(bool allTheWay)
        {
            ExportingController.SendSource("", allTheWay, false, SelectedTextExtent);
        }

        #region Highlight methods

        /// <summary>
        /// Drops the default selections and highlights, resets both extents to TextExtent.Null and
        /// removes table highlighting. Without a viewer nothing changes.
        /// </summary>
        private void ClearDataHighlights()
        {
            if (PdfViewer == null)
                return;
            PdfViewer.TextHighlightingManager.RemoveAllDefaultSelections();
            PdfViewer.TextHighlightingManager.RemoveAllDefaultHighlights();

            HighlightedTextExtent = TextExtent.Null;
            SelectedTextExtent = TextExtent.Null;

            PdfViewer.RemoveTableHighlighting();
        }

        #endregion

        #region Command Executions

        /// <summary>
        /// Shared by every PDF command that has no implementation here.
        /// </summary>
        private static void LogUnsupportedCommand()
        {
            Logger.LogWarning("The command is not supported for PDF.");
        }

        /// <summary>
        /// The block's text is first normalised into number form, honouring the ExportNegative
        /// setting. The source is then built with context from the block's surroundings and the
        /// current document definition.
        /// </summary>
        public override SourceWrapper GetSource(TextExtent block)
        {
            var text = NumberFormatParser.ProcessTextExtentIntoNumberForm(block, SdmWindowViewModel.Settings.ExportNegative, null);
            return CreatePdfSourceToSend(block, text, GetCurrentPdfDocDefn());
        }

        /// <summary>
        /// Deserialises table XML through a sanitising stream and converts each cell into a source
        /// placed at its row and column. It returns null for unparsable XML, zero rows or columns,
        /// or a missing culture. After an exception, the error is logged and whatever table exists
        /// so far is returned, which is null if the exception came before the table was created.
        /// </summary>
        private DMTableWrapper GetDmTableForPdfTable(string pdfTableXmlString)
        {
            DMTableWrapper newDmTable = null;
            try
            {
                using (var xmlSanitizingStream = new XmlSanitizingStream(pdfTableXmlString))
                {
                    var pdfTable = SerializerFactory.GetSerializer(typeof(PdfTable)).Deserialize(xmlSanitizingStream) as PdfTable;
                    if (pdfTable == null)
                    {
                        return newDmTable;
                    }

                    // The extent built from the XML supplies the page number and rotation given to
                    // every cell.
                    var tableExtent = new TextExtent(pdfTableXmlString);
                    var numberOfRows = pdfTable.RowCount;
                    var numberOfColumns = pdfTable.Columncount;

                    if (numberOfRows == 0 || numberOfColumns == 0)
                    {
                        return newDmTable;
                    }

                    newDmTable = new DMTableWrapper(numberOfRows, numberOfColumns);

                    //convertEACH Cell into Source
                    var tableTexts = new TextExtentCollection(pdfTable, tableExtent.PageNumber, tableExtent.PageRotation);

                    // A missing culture aborts the whole table before any cell is built, instead
                    // of failing cell by cell.
                    var culture = ResolveCulture();

                    if (culture == null)
                    {
                        Logger.LogDebug("Culture info was not provided, cancel the source building procedure.");
                        return null;
                    }

                    // The document definition is built once and shared by every cell, since
                    // building it reads the first words of the document.
                    var currentDocDef = GetCurrentPdfDocDefn();

                    foreach (TextExtent textExtent in tableTexts)
                    {
                        var source = CreatePdfSourceToSend(textExtent, textExtent.Text, currentDocDef);
                        newDmTable.SetTableCellSource(source, textExtent.InnerText, textExtent.IsNumeric, textExtent.Row, textExtent.Column);
                    }

                    // Runs only after every cell has been filled, so blank rows and columns are
                    // judged on the complete table before cell context is stored and sources are
                    // adjusted per the LinkTableText setting.
                    newDmTable.ConsolidateFormatChars();
                    newDmTable.DeleteBlankColumns();
                    newDmTable.DeleteBlankRows();
                    newDmTable.StoreCellContextInfo();
                    newDmTable.AdjustTableCellSource(Settings.LinkTableText);
                }
            }
            catch (Exception ex)
            {
                Logger.LogError($"Error to create CreateDMTableForPDFTable: {ex.Message}", ex);
            }

            return newDmTable;
        }

        /// <summary>
        /// Builds a short context string for a linked block. For a table cell it is the row label
        /// plus the column header. Otherwise it is the run of words around the block on its line,
        /// sometimes preceded by the matching run on the line above. Null or empty blocks give an
        /// empty string.
        /// </summary>
        private string GetPdfLinkContext(TextExtent block)
        {
            if (TextExtent.IsNullOrEmpty(block) || string.IsNullOrEmpty(block.Text))
            {
                return string.Empty;
            }

            if (block.InSidePdfTable)
            {
                var tableCellContext = GetPdfLinkTableCellContext(block);
                if (!string.IsNullOrEmpty(tableCellContext))
                {
                    return tableCellContext;
                }
            }

            // When no line is found for the block, it is looked up again at a point 1 unit inside
            // its corner: left + 1 and top - 1, or bottom - 1 on a rotated page. For left 50 and
            // top 700 that is (51, 699). If nothing is there, the result is empty.
            if (PdfViewer.GetLineExtent(block).Count == 0)
            {
                block = block.PageRotation != 0
                    ? GetTextExtentFromPageLocation(new PageCoordinate(block.Location.Page, new Point(block.Location.Left + 1, block.Location.Bottom - 1)))
                    : GetTextExtentFromPageLocation(new PageCoordinate(block.Location.Page, new Point(block.Location.Left + 1, block.Location.Top - 1)));
            }

            if (block == null)
            {
                return "";
            }

            // Generates lines of textExtent, organized by Y coordinates
            var currentTopLines = new List<List<TextExtent>>();
            var indexOfCurrentLine = -1;
            var indexOfLastTopLine = -1;
            var textBefore = TextExtent.Null;
            // Splits the block's line into runs of adjacent extents (IsNextTo), where a gap starts
            // a new run, and remembers which run holds the block. Words A B, a gap, then C give
            // [[A, B], [C]].
            foreach (TextExtent searchingBlock in PdfViewer.GetLineExtent(block))
            {
                if (indexOfLastTopLine == -1 || !textBefore.IsNextTo(searchingBlock))
                {
                    indexOfLastTopLine++;
                    currentTopLines.Add(new List<TextExtent>());
                }

                currentTopLines[indexOfLastTopLine].Add(searchingBlock);
                textBefore = searchingBlock;
                if (searchingBlock.Equals(block))
                {
                    indexOfCurrentLine = indexOfLastTopLine;
                }
            }

            // Groups the line one step above in the same way, so a run above can be paired with
            // the block's run.
            var topLines = new List<List<TextExtent>>();
            indexOfLastTopLine = -1;
            textBefore = TextExtent.Null;
            foreach (TextExtent searchingBlock in PdfViewer.GetLineExtent(block, Direction.Up, 1))
            {
                if (indexOfLastTopLine == -1 || !textBefore.IsNextTo(searchingBlock))
                {
                    indexOfLastTopLine++;
                    topLines.Add(new List<TextExtent>());
                }

                topLines[indexOfLastTopLine].Add(searchingBlock);
                textBefore = searchingBlock;
            }


            // The block was not found on its own line, so its text alone serves as context.
            if (indexOfCurrentLine < 0)
            {
                Logger.LogDebug($"Unable to generate context for block");
                return block.Text;
            }
            
            var context = new StringBuilder();
            // Text Extracting
            if (currentTopLines.Count == 2 && currentTopLines[1].Count > 1)
            {
                if (topLines.Count == 2 && topLines[1].Count > 1)
                {
                    foreach (var text in topLines[indexOfCurrentLine])
                    {
                        context.Append(text.Text).Append(" ");
                    }
                }

                foreach (var text in currentTopLines[indexOfCurrentLine])
                {
                    context.Append(text.Text).Append(" ");
                }
            }
            else if (currentTopLines.Count > 0)
            {
                if (topLines.Count == 1)
                {
                    foreach (var text in topLines[0])
                    {
                        context.Append(text.Text).Append(" ");
                    }
                }

                foreach (var text in currentTopLines[0])
                {
                    context.Append(text.Text).Append(" ");
                }
            }

            // Words are joined with single spaces and the trailing space is trimmed.
            return context.ToString().Trim();
        }

        /// <summary>
        /// Finds the table cell at the block's location. It then scans the same row from column 0
        /// up to the cell's column for the first non-empty cell (the label), and the same column
        /// from row 0 up to the cell's row (the header). For a cell at row 3, column 2 it checks
        /// (3,0), (3,1), then (0,2), (1,2), (2,2). The result is "label header", and either part
        /// may be missing.
        /// </summary>
        private string GetPdfLinkTableCellContext(TextExtent block)
        {
            var cellContext = new StringBuilder();
            if (TextExtent.IsNullOrEmpty(block) || string.IsNullOrEmpty(block.Text) || !block.InSidePdfTable)
            {
                return cellContext.ToString();
            }

            var tableZoneInfo = PdfViewer.GetMatchedTableWordAtLocation(block.Location, block.PageNumber);
            if (TextExtent.IsNullOrEmpty(tableZoneInfo))
            {
                return cellContext.ToString();
            }

            var rowIndex = 0;
            var columnIndex = 0;
            var currentCell = TextExtent.Null;
            var headerCell = TextExtent.Null;
            while (TextExtent.IsNullOrEmpty(currentCell) && columnIndex < tableZoneInfo.TableColumnIndex)
            {
                currentCell = GetTableTextExtent(new TableElementInfo(
                    tableZoneInfo.PageNumber,
                    tableZoneInfo.TableIndex,
                    tableZoneInfo.TableRowIndex,
                    columnIndex++));
            }


            while (TextExtent.IsNullOrEmpty(headerCell) && rowIndex < tableZoneInfo.TableRowIndex)
            {
                headerCell = GetTableTextExtent(new TableElementInfo(
                    tableZoneInfo.PageNumber,
                    tableZoneInfo.TableIndex,
                    rowIndex++,
                    tableZoneInfo.TableColumnIndex));
            }

            if (!TextExtent.IsNullOrEmpty(currentCell))
            {
                cellContext.Append(currentCell.Text).Append(" ");
            }

            if (!TextExtent.IsNullOrEmpty(headerCell))
            {
                cellContext.Append(headerCell.Text);
            }

            return cellContext.ToString();
        }

        /// <summary>
        /// Identifies the document by its opening words and page count, which is passed for both
        /// count arguments. If IsBelreVoDoc is set, the title and URL are stored and the source app
        /// is FDS. Otherwise the definition is loaded from OldSdmCompatibleUrl and marked FDSVBA.
        /// </summary>
        private DocDefnWrapper GetCurrentPdfDocDefn()
        {
            var docDef = new DocDefnWrapper();
            var pdfDocStartString = GetPdfDocStartString();
            var pageCount = PdfViewer.NumPages;

            if (DocumentDefinition.IsBelreVoDoc)
            {
                docDef.FdsDocName = DocumentDefinition.Title;
                docDef.FdsDocUrl = DocumentDefinition.Url;
                docDef.LoadFromPDFDoc(DocumentDefinition.Url, pdfDocStartString, pageCount, pageCount);
                docDef.SourceApp = SdmSourceApp.FDS;
            }
            else
            {
                docDef.LoadFromPDFDoc(DocumentDefinition.OldSdmCompatibleUrl, pdfDocStartString, pageCount, pageCount);
                docDef.SourceApp = SdmSourceApp.FDSVBA;
            }

            return docDef;
        }

        /// <summary>
        /// Computes the link context and uses the AttemptNumeric setting before building the
        /// source.
        /// </summary>
        private SourceWrapper CreatePdfSourceToSend(TextExtent block, string text, DocDefnWrapper docDef)
        {
            var context = GetPdfLinkContext(block);
            return CreatePdfSourceToSend(block, text, context, SdmWindowViewModel.Settings.AttemptNumeric, docDef);
        }

        /// <summary>
        /// Returns an empty SourceWrapper when the block is the TextExtent.Null instance itself
        /// (reference comparison), and null when no culture is available. A FlowingTextExtent is
        /// tagged FreeSelection so that NavigateToSource can rebuild it later.
        /// </summary>
        private SourceWrapper CreatePdfSourceToSend(TextExtent block, string text, string context, bool attemptNumeric, DocDefnWrapper docDefn)
        {
            var source = new SourceWrapper();
            if (block == TextExtent.Null)
            {
                return source;
            }

            var culture = ResolveCulture();

            if (culture == null)
            {
                Logger.LogDebug("Culture info was not provided, cancel the source building procedure.");
                return null;
            }

            var mode = block is FlowingTextExtent
                ? DMLinkLibB.iSource.SelectionMode.FreeSelection
                : DMLinkLibB.iSource.SelectionMode.WordSelection;

            source.SetSourceProperties(block, false, docDefn, attemptNumeric, culture, text, mode);
            source.Context = context;

            return source;
        }

        /// <summary>
        /// Used on double-click. It sends the smallest extent under the pointer, and does nothing
        /// when no text is there.
        /// </summary>
        private void ExportExtentFromScreenLocation(Point screenLocation)
        {
            var smallestExtent = GetSmallestExtentFromScreenLocation(screenLocation);
            if (smallestExtent == null)
            {
                return;
            }

            ExportingController.SendSource("", false, false, smallestExtent);
            UsageLogger.Log(SdmUsageEvent.CommandSourceScreenFullExtend);
        }

        /// <summary>
        /// A click selects the smallest extent under the pointer without scrolling, since it is
        /// already in view. SelectBlock also switches to free-select mode. Focus returns to the
        /// viewer even when no text is hit, and errors are logged and not thrown.
        /// </summary>
        private void SelectTextAtLocation(Point screenLocation)
        {
            try
            {
                var location = GetSmallestExtentFromScreenLocation(screenLocation);
                if (location != null)
                {
                    SelectBlock(location, false);
                    UsageLogger.Log(SdmUsageEvent.CommandPdfFreeSelect);
                }

                FocusOnDocumentViewer();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Returns TextExtent.Null, not null, when the page can't be loaded, so callers that loop
        /// until they get a non-empty cell keep running safely.
        /// </summary>
        private TextExtent GetTableTextExtent(TableElementInfo tableWordKey)
        {
            var pdfPage = GetSdmPdfPage(tableWordKey.PageNumber);
            if (pdfPage == null)
            {
                Logger.LogWarning("Failed to obtain SDM page for page: " + tableWordKey.PageNumber);
                return TextExtent.Null;
            }
            return pdfPage.GetTextExtentFromTableCellSignature(tableWordKey);
        }

        #endregion

        #region Text handling

        private void ScrollTextExtentIntoView(TextExtent text)
        {
            PdfViewer.ScrollIntoView(text);
        }

        /// <summary>
        /// For each block: scroll to it if asked, replace any existing highlight at its location,
        /// remove the previous default selections, then add a selection highlight. Because earlier
        /// selections are removed on every pass, SelectedTextExtent ends up as the last block.
        /// </summary>
        private void SelectBlock(IEnumerable<TextExtent> blocks, bool scroll = true)
        {
            foreach (var block in blocks)
            {
                if (scroll)
                {
                    PdfViewer.ScrollIntoView(block.Location);
                }

                if (PdfViewer.TextHighlightingManager.IsLocationAlreadyHighlighted(block.Location))
                {
                    PdfViewer.TextHighlightingManager.RemoveHighlights(block.Location);
                }
                PdfViewer.TextHighlightingManager.RemoveAllDefaultSelections();

                PdfViewer.TextHighlightingManager.AddHighlight(block, BorderFillColor.SelectionColor);
                SelectedTextExtent = block;
            }
        }

        /// <summary>
        /// Selecting a single block always switches to free-select mode first, so calls made from
        /// table mode leave table mode.
        /// </summary>
        private void SelectBlock(TextExtent block, bool scroll = true)
        {
            CurrentNavigationMode = NavigationMode.FreeSelectMode;
            SelectBlock(new List<TextExtent> { block }, scroll);
        }

        /// <summary>
        /// Highlights the blocks' page locations using the rules of the PageRect overload below.
        /// </summary>
        private void HighlightBlocks(IEnumerable<TextExtent> blocks, BorderFillColor color, bool shouldRemoveHighlights = true, bool scroll = true)
        {
            HighlightBlocks(
                blocks.Select(extent => extent.Location).ToList(),
                color,
                shouldRemoveHighlights,
                scroll);
        }

        /// <summary>
        /// By default, existing highlights of the same colour are removed first, so one hover
        /// highlight replaces the last while highlights of other colours remain. Locations already
        /// highlighted are skipped. The view scrolls to the first block. A null or empty list only
        /// clears.
        /// </summary>
        private void HighlightBlocks(IEnumerable<PageRect> blocks, BorderFillColor color, bool shouldRemoveHighlights = true, bool scroll = true)
        {
            if (shouldRemoveHighlights)
                PdfViewer.TextHighlightingManager.RemoveHighlights(color);

            if (blocks == null || blocks.Count() == 0)
            {
                return;
            }

            foreach (var block in blocks)
            {
                if (PdfViewer.TextHighlightingManager.IsLocationAlreadyHighlighted(block)) continue;
                PdfViewer.TextHighlightingManager.AddHighlight(block, color);
            }

            if (scroll)
            {
                PdfViewer.ScrollIntoView(blocks.First());
            }
        }

        /// <summary>
        /// Parses the highlighted table XML, gathers the culture-dependent cell texts and guesses
        /// cultures from them. It returns null when no table is highlighted, the XML does not yield
        /// a table, or any step throws.
        /// </summary>
        protected override List<CultureInfo> GuessCultureUnderTableMode()
        {
            try
            {
                var xml = PdfViewer.GetHighlightedTableInXmlString();
                if (string.IsNullOrEmpty(xml))
                {
                    return null;
                }

                PdfTable pdfTable;
                using (var xmlSanitizingStream = new XmlSanitizingStream(xml))
                {
                    pdfTable = SerializerFactory.GetSerializer(typeof(PdfTable)).Deserialize(xmlSanitizingStream) as PdfTable;
                }
                if (pdfTable == null)
                {
                    return null;
                }
                var tableExtent = new TextExtent(xml);
                var textExtentCollection = new TextExtentCollection(pdfTable, tableExtent.PageNumber, tableExtent.PageRotation);

                return NumberFormatParser.GuessPossibleCultures(textExtentCollection.ToCultureDepentCollection());
            }
            catch (Exception ex)
            {
                Logger.LogDebug("Failed to guess culture for selected table", ex);
            }

            return null;
        }

        /// <summary>
        /// Returns null when nothing is selected, whether the selection is null or TextExtent.Null.
        /// Errors are logged at debug level and also give null.
        /// </summary>
        protected override List<CultureInfo> GuessCultureUnderCellMode()
        {
            try
            {
                if (SelectedTextExtent == null || SelectedTextExtent == TextExtent.Null)
                    return null;

                return NumberFormatParser.GuessPossibleCultures(SelectedTextExtent);
            }
            catch (Exception ex)
            {
                Logger.LogDebug("Failed to guess culture for selected text", ex);
            }
            return null;
        }
        #endregion

        #region SdmPdfium native interaction methods

        /// <summary>
        /// The first request for a page asks the viewer and caches the result. A page that comes
        /// back null is not cached, so a later call tries again. With the HighlightAllLines debug
        /// setting, the line overlay is redrawn only when the page or rotation differs from the
        /// last drawn one, after the old overlay ids are unhighlighted.
        /// </summary>
        private SdmPdfPage GetSdmPdfPage(int page)
        {
            // If TextExtents of this page is not yet processed, do it now
            if (!_pageNumberTextExtentsMapping.ContainsKey(page))
            {
                var sdmPdfPage = PdfViewer.GetSdmPdfPage(page);
                if (sdmPdfPage == null)
                {
                    return null;
                }

                if (!_pageNumberTextExtentsMapping.ContainsKey(page))
                {
                    _pageNumberTextExtentsMapping.Add(page, sdmPdfPage);
                }
            }

            // Line highlighting - Under Debug Mode Only
            if (DebugSettings.HighlightAllLines)
            {
                var currentOrientation = PdfViewer.CurrentPageOrientation;

                if(_lastHighlightedPage != page || _lastHighlightedRotation != currentOrientation)
                {
                    _lastHighlightedPage = page;
                    _lastHighlightedRotation = currentOrientation;

                    if (_highlightedRects != null)
                    {
                        _highlightedRects.ForEach(rect => ActiveXPdfViewer.UnhighlightRect(rect));
                    }

                    _highlightedRects = PdfViewer.GetSdmPdfPage(page).GetAllLinesRects().Select(rect => ActiveXPdfViewer.HighlightRect(page, rect,
                        BorderFillColor.HighlightAllLinesColor, SdmPdfiumViewer.RotationFrameOfReference.NotRotated)).ToList();

                }
            }

            return _pageNumberTextExtentsMapping[page];
        }

        /// <summary>
        /// Collects the text of the first numberOfWords extents across pages in order, joined by
        /// spaces, stopping mid-page when the count is reached. With pages of 60 and 80 extents and
        /// the default of 101, it takes all 60 from page 0 and 41 from page 1. A shorter document
        /// gives fewer words, and every page visited is loaded into the cache.
        /// </summary>
        public string GetPdfDocStartString(int numberOfWords = 101)
        {
            var builder = new StringBuilder();
            var numberOfWordsCounted = 0;
            var numPages = PdfViewer.NumPages;
            for (var i = 0; numberOfWordsCounted < numberOfWords && i < numPages; i++)
            {
                foreach (var textExtent in GetTextExtentsAtPage(i))
                {
                    builder.Append(textExtent.Text).Append(" ");
                    if (++numberOfWordsCounted >= numberOfWords)
                    {
                        break;
                    }
                }
            }

            return builder.ToString().Trim();
        }

        /// <summary>
        /// Returns the first processed extent on the page that IsInside relates to the given
        /// location. It returns null when the page can't be loaded or nothing matches.
        /// </summary>
        public TextExtent GetMatchingTextExtent(TextExtent textExtent)
        {
            var sdmPdfPage = GetSdmPdfPage(textExtent.PageNumber);
            if (sdmPdfPage == null)
            {
                return null;
            }

            PageRect targetLocation = textExtent.Location;
            return sdmPdfPage.GetProcessedTextExtents().FirstOrDefault(text => targetLocation.IsInside(text.Location));
        }

        /// <summary>
        /// Returns the first extent at the point, or null when there is none.
        /// </summary>
        public TextExtent GetTextExtentFromPageLocation(PageCoordinate location)
        {
            return GetTextExtentsFromPageLocation(location).FirstOrDefault();
        }

        /// <summary>
        /// Returns an empty list when the page can't be loaded, so callers can enumerate the result
        /// without a null check.
        /// </summary>
        public IList<TextExtent> GetTextExtentsFromPageLocation(PageCoordinate location)
        {
            var sdmPdfPage = GetSdmPdfPage(location.Page);
            return sdmPdfPage?.GetTextExtentsFromPoint(location.ToPoint()) ?? new List<TextExtent>();
        }

        public IEnumerable<TextExtent> GetTextExtentsAtPage(int page)
        {
            var sdmPdfPage = GetSdmPdfPage(page);
            return sdmPdfPage?.GetProcessedTextExtents() ?? new List<TextExtent>();
        }

        /// <summary>
        /// Chooses the extent with the smallest area, so a word wins over a larger enclosing
        /// extent. On equal areas the earlier extent is kept: areas 400, 120 and 120 pick the
        /// second. It returns null when there are no hits.
        /// </summary>
        private TextExtent GetSmallestExtentFromScreenLocation(Point location)
        {
            var extents = GetTextExtentsFromScreenLocation(location);
            TextExtent smallest = null;
            foreach (var extent in extents)
            {
                if (smallest != null && extent.Location.Area >= smallest.Location.Area)
                    continue;
                smallest = extent;
            }

            return smallest;
        }

        /// <summary>
        /// Maps the screen point to a page coordinate. Page -1 means the point is outside every
        /// page, which gives an empty list. Otherwise the point is unrotated and truncated to whole
        /// units (12.9 becomes 12), so the lookup happens in the page's unrotated frame.
        /// </summary>
        private IList<TextExtent> GetTextExtentsFromScreenLocation(Point location)
        {
            var pageCoordinate = ActiveXPdfViewer.GetPageCoordinate(location);
            if (pageCoordinate.Page == -1)
            {
                return new List<TextExtent>();
            }

            var screenPointF = ActiveXPdfViewer.UnRotate(pageCoordinate.Page, pageCoordinate.ToPoint());
            var unrotatedToScreen = new PageCoordinate(pageCoordinate.Page, Point.Truncate(screenPointF));
            return GetTextExtentsFromPageLocation(unrotatedToScreen);
        }

        #endregion

        #region Events handle

        /// <summary>
        /// Skips the work after disposal or without a viewer. Every handler subscribed here is
        /// removed in UnhookEvents, so the two lists must change together.
        /// </summary>
        private void HookPdfEvents()
        {
            if (IsDisposed)
            {
                return;
            }

            if (PdfViewer == null)
            {
                Logger.LogError("PdfViewer is nothing when trying to hook up events.");
                return;
            }

            ActiveXPdfViewer.MouseMoved += OnMouseMoved;
            ActiveXPdfViewer.MouseDragged += PdfViewerOnMouseDragged;
            ActiveXPdfViewer.MouseDown += PdfViewerOnMouseDown;
            ActiveXPdfViewer.MouseDoubleClicked += PdfiumViewerOnMouseLeftDoubleClick;
            ActiveXPdfViewer.MouseUp += PdfViewerOnMouseUp;
            ActiveXPdfViewer.KeyDown += PdfViewerOnKeyDown;
            ActiveXPdfViewer.DisplayRectangleChanged += PdfViewerOnDisplayRectangleChanged;
        }

        /// <summary>
        /// Removes exactly the handlers added in HookPdfEvents. After disposal, or without a
        /// viewer, it does nothing.
        /// </summary>
        protected override void UnhookEvents()
        {
            if (IsDisposed)
            {
                return;
            }

            if (PdfViewer == null)
            {
                Logger.LogDebug("PdfViewer is nothing when trying to unhook events");
                return;
            }

            ActiveXPdfViewer.MouseMoved -= OnMouseMoved;
            ActiveXPdfViewer.MouseDragged -= PdfViewerOnMouseDragged;
            ActiveXPdfViewer.MouseDown -= PdfViewerOnMouseDown;
            ActiveXPdfViewer.MouseDoubleClicked -= PdfiumViewerOnMouseLeftDoubleClick;
            ActiveXPdfViewer.MouseUp -= PdfViewerOnMouseUp;
            ActiveXPdfViewer.KeyDown -= PdfViewerOnKeyDown;
            ActiveXPdfViewer.DisplayRectangleChanged -= PdfViewerOnDisplayRectangleChanged;
        }

        /// <summary>
        /// Scrolling or zooming changes the display rectangle, so the page and zoom bindings are
        /// refreshed.
        /// </summary>
        private void PdfViewerOnDisplayRectangleChanged(object sender, EventArgs e)
        {
            OnPropertyChanged(nameof(CurrentPage));
            OnPropertyChanged(nameof(ZoomPercent));
        }

        /// <summary>
        /// MouseUp casts the session according to the current mode, so a session started under the
        /// old mode is dropped. The setter also clears its visuals.
        /// </summary>
        protected override void OnModeChanged(NavigationMode newMode)
        {
            base.OnModeChanged(newMode);
            try
            {
                SelectionInProgress = null;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Double-clicks are ignored in None mode. In the other modes they send the extent under
        /// the pointer.
        /// </summary>
        private void PdfiumViewerOnMouseLeftDoubleClick(SdmPdfiumViewer pdfDocumentViewer, Point parameter)
        {
            try
            {
                if (CurrentNavigationMode == NavigationMode.None)
                {
                    return;
                }

                ExportExtentFromScreenLocation(parameter);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// A press clears previous selections and starts a session of the type the current mode
        /// needs, anchored at the press point. Assigning the session clears any session already in
        /// progress.
        /// </summary>
        private void PdfViewerOnMouseDown(SdmPdfiumViewer sender, Point parameter)
        {
            try
            {
                PdfViewer.TextHighlightingManager.RemoveAllDefaultSelections();

                SelectionInProgress = NewSelectionForCurrentMode();
                SelectionInProgress.SetStart(parameter);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Ignored when no session has a start point. A press and release that CouldBeAClick
        /// selects the word under the pointer. Otherwise the drag completes as a table or text
        /// selection depending on the mode, and in None mode a drag is simply discarded. The
        /// session is always released at the end.
        /// </summary>
        private void PdfViewerOnMouseUp(SdmPdfiumViewer sender, Point e)
        {
            try
            {
                if (SelectionInProgress == null || !SelectionInProgress.HasStart) return;
                SelectionInProgress.SetEnd(e);
                if (SelectionInProgress.CouldBeAClick())
                {
                    SelectTextAtLocation(e);
                }
                else if (CurrentNavigationMode == NavigationMode.TableMode)
                {
                    CompleteTableSelection((TableSelectionSession)SelectionInProgress);
                }
                else if (CurrentNavigationMode == NavigationMode.FreeSelectMode)
                {
                    CompleteTextSelection((TextSelectionSession)SelectionInProgress);
                }
                SelectionInProgress = null;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// The selected rectangles are copied out before the session is cleared, and are then drawn
        /// in the selection colour.
        /// </summary>
        private void CompleteTextSelection(TextSelectionSession textSelection)
        {
            SelectedTextExtent = textSelection.GetTextExtent();
            var rects = textSelection.CopyOfSelectedRects;
            textSelection.Clear();
            if (rects != null)
                HighlightBlocks(rects, BorderFillColor.SelectionColor);
        }

        /// <summary>
        /// Clears default highlights and selections, then passes the dragged, unrotated rectangle
        /// to the viewer to define a table. A drag that yields no rectangle changes nothing else.
        /// </summary>
        private void CompleteTableSelection(TableSelectionSession selectionSession)
        {
            PdfViewer.TextHighlightingManager.RemoveAllDefaultHighlights();
            PdfViewer.TextHighlightingManager.RemoveAllDefaultSelections();
            var tableRect = selectionSession.GetUnrotatedPageRect();
            if (tableRect != null) PdfViewer.HighlightDefinedTable(tableRect.Value);
        }

        /// <summary>
        /// While dragging, the coordinate readout follows the pointer and the session's end point
        /// moves with it.
        /// </summary>
        private void PdfViewerOnMouseDragged(SdmPdfiumViewer sender, Point location)
        {
            try
            {
                UpdateCoordinateDiagnostics(location);
                SelectionInProgress?.SetEnd(location);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Hover highlighting runs only in free-select and table modes. It is skipped when the hits
        /// equal the previous ones element by element. It draws only when every hit could be a
        /// number. No hits passes that test, since All is true for an empty list, which clears the
        /// hover highlight and stores the empty list.
        /// </summary>
        private void OnMouseMoved(SdmPdfiumViewer sender, Point parameter)
        {
            try
            {
                UpdateCoordinateDiagnostics(parameter);
                if (CurrentNavigationMode != NavigationMode.FreeSelectMode &&
                    CurrentNavigationMode != NavigationMode.TableMode)
                {
                    return;
                }

                var newBlocks = GetTextExtentsFromScreenLocation(parameter);

                var skipProcess =
                    _hoveredBlocks != null
                    && _hoveredBlocks.Count > 0
                    && newBlocks != null
                    && newBlocks.Count == _hoveredBlocks.Count;

                if (skipProcess)
                {
                    for (var i = 0; i < _hoveredBlocks.Count; i++)
                    {
                        if (_hoveredBlocks[i] == newBlocks[i]) continue;
                        skipProcess = false;
                        break;
                    }
                }

                if (skipProcess)
                {
                    return;
                }

                if (!newBlocks.All(extent => NumberFormatParser.IsPossibleNumber(extent.Text, true)))
                {
                    return;
                }

                HighlightBlocks(newBlocks, BorderFillColor.HoverColor, shouldRemoveHighlights: true, scroll: false);
                _hoveredBlocks = newBlocks;
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Table mode drags define a table rectangle, and every other mode drags a text selection.
        /// </summary>
        private SelectionSession NewSelectionForCurrentMode()
        {
            if (IsInTableMode)
            {
                return new TableSelectionSession(PdfViewer, ActiveXPdfViewer);
            }
            return new TextSelectionSession(PdfViewer, ActiveXPdfViewer);
        }

        /// <summary>
        /// Replacing the session, with null included, first clears the old one, so only one session
        /// shows at a time.
        /// </summary>
        private SelectionSession SelectionInProgress
        {
            get => _selection;
            set
            {
                _selection?.Clear();
                _selection = value;
            }
        }

        /// <summary>
        /// Unhandled keys go to KeyDownHandler once and are then marked handled whatever the
        /// handler did. Focus returns to the viewer. Exceptions are logged and not thrown.
        /// </summary>
        private void PdfViewerOnKeyDown(object sender, KeyEventArgs e)
        {
            try
            {
                if (e.Handled)
                {
                    return;
                }

                KeyDownHandler.HandleKeyEvent(e);
                e.Handled = true;

                FocusOnDocumentViewer();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }
        #endregion

        #region Key Down event handlers


        /// <summary>
        /// Moves from the selected table cell one step per pass in the arrow's direction, skipping
        /// empty cells, until a non-empty cell is found or the indices leave the table. If no cell
        /// is found, the selection stays where it was. Usage is logged either way.
        /// </summary>
        private void TextModeTableWordsArrowKeyNavigate(KeyEventArgs a)
        {
            try
            {
                if (a.Handled)
                {
                    return;
                }
                a.Handled = true;

                if (TextExtent.IsNullOrEmpty(SelectedTextExtent))
                {
                    return;
                }

                //up -1
                //down +1
                //left -1
                //right +1

                var newRow = SelectedTextExtent.TableRowIndex;
                var newColumn = SelectedTextExtent.TableColumnIndex;
                var newTextExtent = TextExtent.Null;
                while (TextExtent.IsNullOrEmpty(newTextExtent) && newRow >= 0 && newRow < SelectedTextExtent.TableRowCount && newColumn >= 0 && newColumn < SelectedTextExtent.TableColumnCount)
                {
                    if (a.KeyCode == Keys.Right)
                    {
                        // Rotation decides how an arrow maps onto rows and columns: 0 moves as
                        // pressed, 180 reverses, 90 and 270 swap the axes, and other values behave
                        // like 0. At rotation 90, Right moves to the next row.
                        switch (SelectedTextExtent.TableRotation)
                        {
                            case 0:
                                newColumn++;
                                break;
                            case 90:
                                newRow++;
                                break;
                            case 180:
                                newColumn--;
                                break;
                            case 270:
                                newRow--;
                                break;
                            default:
                                newColumn++;
                                break;
                        }
                    }
                    else if (a.KeyCode == Keys.Left)
                    {
                        switch (SelectedTextExtent.TableRotation)
                        {
                            case 0:
                                newColumn--;
                                break;
                            case 90:
                                newRow--;
                                break;
                            case 180:
                                newColumn++;
                                break;
                            case 270:
                                newRow++;
                                break;
                            default:
                                newColumn--;
                                break;
                        }
                    }
                    else if (a.KeyCode == Keys.Up)
                    {
                        switch (SelectedTextExtent.TableRotation)
                        {
                            case 0:
                                newRow--;
                                break;
                            case 90:
                                newColumn++;
                                break;
                            case 180:
                                newRow++;
                                break;
                            case 270:
                                newColumn--;
                                break;
                            default:
                                newRow--;
                                break;
                        }
                    }
                    else if (a.KeyCode == Keys.Down)
                    {
                        switch (SelectedTextExtent.TableRotation)
                        {
                            case 0:
                                newRow++;
                                break;
                            case 90:
                                newColumn--;
                                break;
                            case 180:
                                newRow--;
                                break;
                            case 270:
                                newColumn++;
                                break;
                            default:
                                newRow++;
                                break;
                        }
                    }
                    newTextExtent = GetTableTextExtent(new TableElementInfo(SelectedTextExtent.PageNumber, SelectedTextExtent.TableIndex, newRow, newColumn));
                }


                if (!TextExtent.IsNullOrEmpty(newTextExtent))
                {
                    SelectBlock(newTextExtent);
                }
                UsageLogger.Log(SdmUsageEvent.KeyboardTableNavigation);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Words inside a table use cell navigation. Otherwise Left and Right move to the nearest
        /// extent on the same line that could be a number. Up and Down search nearby lines for a
        /// possible number in the same column. Other keys are left unhandled.
        /// </summary>
        private void TextModeArrowKeyNavigate(KeyEventArgs a)
        {
            try
            {
                if (a.Handled)
                {
                    return;
                }
                if (SelectedTextExtent.InSidePdfTable)
                {
                    TextModeTableWordsArrowKeyNavigate(a);
                    return;
                }

                if (a.KeyCode == Keys.Right)
                {
                    a.Handled = true;
                    var lines = PdfViewer.GetLineExtent(SelectedTextExtent);
                    var stopCount = false;
                    // Extents up to and including the selected one are skipped, and the first
                    // possible number after it is selected.
                    foreach (var block in lines)
                    {
                        if (!stopCount)
                        {
                            stopCount = block.Equals(SelectedTextExtent);
                            continue;
                        }

                        if (!NumberFormatParser.IsPossibleNumber(block.Text, true))
                        {
                            continue;
                        }

                        SelectBlock(block);
                        break;
                    }
                }
                else if (a.KeyCode == Keys.Left)
                {
                    a.Handled = true;
                    var lines = PdfViewer.GetLineExtent(SelectedTextExtent);
                    var stopCount = false;
                    // Walks the line backwards, so the first possible number found before the
                    // selection is the nearest one to its left.
                    for (int i = lines.Count - 1; i >= 0; i--)
                    {
                        if (!stopCount)
                        {
                            stopCount = lines[i].Equals(SelectedTextExtent);
                            continue;
                        }

                        if (!NumberFormatParser.IsPossibleNumber(lines[i].Text, true))
                        {
                            continue;
                        }

                        SelectBlock(lines[i]);
                        break;
                    }

                }
                else if (a.KeyCode == Keys.Up)
                {
                    a.Handled = true;
                    // Searches up to 99 lines away. Empty lines are skipped, while reaching a line
                    // on another page ends the search.
                    for (var i = 1; i < 100; i++)
                    {
                        var lines = PdfViewer.GetLineExtent(SelectedTextExtent, Direction.Up, i);
                        if (lines.Count == 0)
                        {
                            continue;
                        }

                        var pageNumber = lines[0].Location.Page;
                        if (pageNumber != SelectedTextExtent.Location.Page)
                        {
                            break;
                        }

                        foreach (var line in lines)
                        {
                            if (!NumberFormatParser.IsPossibleNumber(line.Text, true) || !line.IsInSameColumn(SelectedTextExtent))
                            {
                                continue;
                            }

                            SelectBlock(line);
                            return;
                        }
                    }
                }
                else if (a.KeyCode == Keys.Down)
                {
                    a.Handled = true;
                    // Same search as for Up, in the downward direction.
                    for (var i = 1; i < 100; i++)
                    {
                        var lines = PdfViewer.GetLineExtent(SelectedTextExtent, Direction.Down, i);
                        if (lines.Count == 0)
                        {
                            continue;
                        }

                        var pageNumber = lines[0].Location.Page;
                        if (pageNumber != SelectedTextExtent.Location.Page)
                        {
                            break;
                        }

                        foreach (var line in lines)
                        {
                            if (!NumberFormatParser.IsPossibleNumber(line.Text, true) || !line.IsInSameColumn(SelectedTextExtent))
                            {
                                continue;
                            }

                            SelectBlock(line);
                            return;
                        }
                    }
                }

                // A successful Up or Down move returns before reaching this line, so it logs only
                // the other outcomes.
                UsageLogger.Log("PDF_ArrowKeyNavigate", SdmUsageSource.Keyboard);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Down and Up move to the next or previous table. Right enters the highlighted table at
        /// its first data cell in free-select mode, or drops to None mode when the table has none.
        /// Other keys stay unhandled so other handlers can act on them.
        /// </summary>
        private void TableModeArrowKeyNavigate(KeyEventArgs a)
        {
            try
            {
                if (a.Handled)
                {
                    return;
                }
                a.Handled = true;

                switch (a.KeyCode)
                {
                    case Keys.Down:
                        NextTable();
                        break;
                    case Keys.Up:
                        PreviousTable();
                        break;
                    case Keys.Right:
                        ClearDataHighlights();
                        var firstTextExtentInHighlightedTable = PdfViewer.FirstDataCellInHighlightedTable();
                        if (!TextExtent.IsNullOrEmpty(firstTextExtentInHighlightedTable))
                        {
                            SelectBlock(firstTextExtentInHighlightedTable, scroll:false);
                            CurrentNavigationMode = NavigationMode.FreeSelectMode;
                            ScrollTextExtentIntoView(firstTextExtentInHighlightedTable);
                        }
                        else
                        {
                            CurrentNavigationMode = NavigationMode.None;
                        }
                        break;
                    case Keys.Left:
                        // A workaround to close the browser panel
                        a.Handled = false;
                        break;
                    default:
                        a.Handled = false;
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        /// <summary>
        /// Enter sends only when something is selected. Errors are logged and reported as not
        /// handled.
        /// </summary>
        public override bool HandleEnterKeyEvent()
        {
            try
            {
                return IsAnyTextRangeSelected && SendSource();
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
                return false;
            }
        }

        /// <summary>
        /// When the formula builder is available, sending waits until the formula is ready. Without
        /// it, a selection is required. The send then goes all the way.
        /// </summary>
        public override bool HandleCtrlEnterKeyEvent()
        {
            try
            {
                if (SdmWindowViewModel.FormulaBuilderViewModel.IsFormulaBuilderAvailable &&
                    !SdmWindowViewModel.FormulaBuilderViewModel.IsFormulaReadyForSending)
                {
                    return false;
                }
                if (!SdmWindowViewModel.FormulaBuilderViewModel.IsFormulaBuilderAvailable && !IsAnyTextRangeSelected)
                {
                    return false;
                }
                return SendSource(allTheWay: true);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
                return false;
            }
        }

        /// <summary>
        /// Esc toggles modes. In table mode it goes to free-select. In free-select mode with a
        /// selection, it re-enters table mode on the table holding the selection. It returns false
        /// when nothing is selected or no table XML is available, and true otherwise, errors
        /// included.
        /// </summary>
        public override bool HandleEscKeyEvent()
        {
            try
            {
                switch (CurrentNavigationMode)
                {
                    case NavigationMode.TableMode:
                    {
                        EnterFreeSelectMode(false, true);
                        break;
                    }

                    case NavigationMode.FreeSelectMode:
                    {
                        if (!IsAnyTextRangeSelected)
                        {
                            return false;
                        }

                        var result = EnterTableMode();
                        // Reenter the table mode. So we need to make sure selectedTextExtent is not null
                        if (!result)
                        {
                            return true;
                        }
                        var tableXml = PdfViewer.GetHighlightedTableInXmlString();
                        if (string.IsNullOrEmpty(tableXml))
                        {
                            return false;
                        }
                        SelectedTextExtent = new TextExtent(tableXml);
                        PdfViewer.ScrollIntoView(SelectedTextExtent);
                        break;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError("Failed to handle ESC pressing event in PDF document", ex);
            }

            return true;
        }

        /// <summary>
        /// Only Up and Down in table mode count as valid. Masking with Keys.KeyCode strips modifier
        /// bits, so Shift+Up also counts.
        /// </summary>
        bool IKeyValidator.IsValidForCurrentMode(Keys keyData)
        {
            if (IsInTableMode)
            {
                var keyCode = (keyData & Keys.KeyCode);
                if (keyCode == Keys.Up || keyCode == Keys.Down)
                {
                    return true;
                }
            }

            return false;
        }
        #endregion

        #region Disposing
        /// <summary>
        /// Marks the view model disposed straight away and posts disposal of the viewer and the
        /// base object to the main dispatcher at background priority. Repeated calls return early,
        /// and later hook and unhook calls see IsDisposed and do nothing.
        /// </summary>
        protected override void OnDispose()
        {
            if (IsDisposed)
            {
                return;
            }

            // Since PdfiumViewer is a third-party component that uses tricky mechanism to cache and dispose resource,
            // calling Dispose method in a random thread may cause threading issue.
            AppEnvironment.BeginInvokeOnMainDispatcher(() =>
            {
                try
                {
                    if (PdfViewer != null)
                    {
                        PdfViewer.Dispose();
                    }

                    base.OnDispose();
                }
                catch (Exception ex)
                {
                    Logger.LogError("Failed to dispose PDF document VM", ex);
                }
            }, DispatcherPriority.Background);
            IsDisposed = true;
        }
        #endregion

        #endregion

        #region IPdfLinkable implementation
        //These were abstracted out into a seperate interface to allow the sdm pdf flash object to access this functionality and still inherit from pdf overlay
        SourceWrapper IPdfLinkable.CreatePdfSourceToSend(TextExtent block, string text, DocDefnWrapper docDefn)
        {
            // The explicit interface members forward to the private implementations, so callers
            // holding IPdfLinkable reach them without widening this class's public surface.
            return CreatePdfSourceToSend(block, text, docDefn);
        }

        SourceWrapper IPdfLinkable.CreatePdfSourceToSend(TextExtent block, string text, string context, bool attemptNumeric,
            DocDefnWrapper docDefn)
        {
            return CreatePdfSourceToSend(block, text, context, attemptNumeric, docDefn);
        }

        DMTableWrapper IPdfLinkable.GetDmTableForPdfTable(string pdfTableXmlString)
        {
            return GetDmTableForPdfTable(pdfTableXmlString);
        }

        DocDefnWrapper IPdfLinkable.GetCurrentPdfDocDefn()
        {
            return GetCurrentPdfDocDefn();
        }

        string IPdfLinkable.CurrentHighlightedTableXmlString => CurrentHighlightedTableXmlString;

        /// <summary>
        /// Writes go through the SelectedTextExtent property, so SelectedText and command states
        /// update as they do for local changes.
        /// </summary>
        TextExtent IPdfLinkable.SelectedTextExtent { get => SelectedTextExtent; set => SelectedTextExtent = value; }

        #endregion

        /// <summary>
        /// Searches through the Pdfium document, turns each hit's character span into a rectangle
        /// on its page, and wraps it in a Match that keeps its own highlight. One match is current:
        /// it uses another colour and is scrolled into view. The result message reads "i of n".
        /// </summary>
        public class PdfiumSearchingViewModel : DocumentSearchingViewModel<PdfiumDocumentViewModel>
        {
            /// <summary>
            /// Id meaning a match has no highlight drawn.
            /// </summary>
            private const int NoHighlight = -1;

            private Match _currentMatch;

            private List<Match> _matches = new List<Match>();

            public PdfiumSearchingViewModel(PdfiumDocumentViewModel document)
                : base(document)
            {
            }

            protected override void SearchPrevImpl()
            {
                GetNextSearchResult(SearchDirection.Backward);
            }

            protected override void SearchNextImpl()
            {
                GetNextSearchResult(SearchDirection.Forward);
            }

            /// <summary>
            /// Earlier matches are cleared first. It returns false when nothing is found, leaving
            /// no current match. Otherwise every hit is highlighted and the first becomes current.
            /// The case-matching and whole-word flags are passed to Search in that order.
            /// </summary>
            protected override bool Search(string term, bool shouldSearchWithWholeWord, bool shouldSearchWithCaseMatching)
            {
                ClearMatches();

                var pdfView = Document.PdfViewer;
                var control = Document.ActiveXPdfViewer;
                var pdfMatches = control.Document.Search(
                    term,
                    shouldSearchWithCaseMatching,
                    shouldSearchWithWholeWord);

                if (pdfMatches.Items.Count == 0)
                {
                    return false;
                }

                foreach (var match in pdfMatches.Items)
                {
                    var span = match.TextSpan;
                        
                    var sdmPage = pdfView.GetSdmPdfPage(span.Page);
                    // The span's characters are measured as a single bounding rectangle on the
                    // page.
                    var charBounds = sdmPage.GetCharacterBounds(span.Offset, span.Length);
                    _matches.Add(new Match(match, span.Page, charBounds, control));
                }

                SetCurrentMatch(0);
                return true;
            }

            public override void ClearSearch()
            {
                ClearMatches();
                base.ClearSearch();
            }

            /// <summary>
            /// Colours shared by all matches: one for every hit and one for the current hit.
            /// </summary>
            private static BorderFillColor AllResultsColor = BorderFillColor.SearchResultColor;
            private static BorderFillColor SelectedResultColor = BorderFillColor.ActiveSearchResultColor;

            /// <summary>
            /// Owns one highlight id on the control. The constructor draws the all-results
            /// highlight at once, so every match is visible as soon as it is created.
            /// </summary>
            private class Match
            {
                private readonly int _page;
                private readonly Rect _rect;
                private readonly SdmPdfiumViewer _control;
                private bool _isCurrent;
                private int _highlightId = NoHighlight;

                public Match(PdfMatch match, int page, Rect rect, SdmPdfiumViewer control)
                {
                    _page = page;
                    _rect = rect;
                    _control = control;
                    ApplyHighlight(AllResultsColor);
                }

                /// <summary>
                /// Changing IsCurrent redraws the highlight in the other colour by removing the old
                /// one and adding a new one.
                /// </summary>
                public bool IsCurrent
                {
                    get => _isCurrent;
                    set
                    {
                        _isCurrent = value;
                        var color = _isCurrent ? SelectedResultColor : AllResultsColor;
                        ApplyHighlight(color);
                    }
                }

                private bool HasHighlight => _highlightId != NoHighlight;

                /// <summary>
                /// Safe to call repeatedly: once cleared, the id is reset to NoHighlight.
                /// </summary>
                public void ClearHighlight()
                {
                    if (!HasHighlight) return;
                    _control.UnhighlightRect(_highlightId);
                    _highlightId = NoHighlight;
                }

                /// <summary>
                /// Builds the rectangle with Left and Bottom as its origin and scrolls the control
                /// to it on the match's page.
                /// </summary>
                public void ScrollIntoView()
                {
                    var rect = new RectangleF(_rect.Left, _rect.Bottom, _rect.Width, _rect.Height);
                    var pdfRectangle = new PdfRectangle(_page, rect);
                    _control.ScrollIntoView(pdfRectangle);
                }

                private void ApplyHighlight(BorderFillColor color)
                {
                    ClearHighlight();
                    _highlightId = _control.HighlightRect(_page, _rect, color, SdmPdfiumViewer.RotationFrameOfReference.NotRotated);
                }
            }

            /// <summary>
            /// Replacing the list first removes the highlights of every old match.
            /// </summary>
            private List<Match> Matches
            {
                get => _matches;
                set
                {
                    foreach (var match in _matches)
                    {
                        match.ClearHighlight();
                    }

                    _matches = value;
                }
            }

            /// <summary>
            /// Returns 0 when there is no current match, and -1 when the current match is not in
            /// the list.
            /// </summary>
            private int IndexOfCurrentMatch()
            {
                if (_matches == null || _currentMatch == null)
                    return 0;
                return _matches.IndexOf(_currentMatch);
            }

            /// <summary>
            /// The current match is unset before the list is dropped, so its highlight is removed
            /// along with the rest.
            /// </summary>
            private void ClearMatches()
            {
                SetCurrentMatch(null);
                Matches = new List<Match>();
            }

            /// <summary>
            /// The index must be valid, since List indexing throws otherwise. Search only calls
            /// this with 0 after checking that there are hits.
            /// </summary>
            private void SetCurrentMatch(int index)
            {
                SetCurrentMatch(_matches[index]);
            }

            /// <summary>
            /// The old current match returns to the normal colour, and the new one is marked and
            /// scrolled into view. Passing null just clears the current match. The message is
            /// refreshed in both cases.
            /// </summary>
            private void SetCurrentMatch(Match newCurrentMatch)
            {
                if (_currentMatch != null)
                {
                    _currentMatch.IsCurrent = false;
                }

                _currentMatch = newCurrentMatch;

                if (_currentMatch != null)
                {
                    _currentMatch.IsCurrent = true;
                    _currentMatch.ScrollIntoView();
                }

                SearchResultMessage = GenerateSearchResultMessage();
            }

            /// <summary>
            /// The index is shown 1-based, so the third of seven matches reads "3 of 7". It is null
            /// when there is no current match.
            /// </summary>
            private string GenerateSearchResultMessage()
            {
                if (_currentMatch == null || Matches == null || Matches.Count == 0)
                {
                    return null;
                }

                return $"{IndexOfCurrentMatch() + 1} of {Matches.Count}";
            }

            /// <summary>
            /// The index is offset by one in the search direction and reduced with
            /// PdfiumUtilities.Modulo by the match count. Forward from index 4 of 5 gives 5 mod 5 =
            /// 0, the first match. It returns false when there are no matches.
            /// </summary>
            private bool GetNextSearchResult(SearchDirection direction)
            {
                var total = _matches.Count;
                if (total == 0)
                {
                    return false;
                }

                var offset = (direction == SearchDirection.Forward) ? 1 : -1;
                var next = PdfiumUtilities.Modulo(IndexOfCurrentMatch() + offset, total);

                SetCurrentMatch(next);
                return true;
            }
        }
    }
}
