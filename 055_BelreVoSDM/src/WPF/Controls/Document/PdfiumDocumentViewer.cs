/*
 * Hosts a Pdfium-based PDF control inside the document viewer and serves the loaded document's
 * page geometry, text lines, highlights and table navigation to the rest of the application. The
 * static constructor makes sure the native Pdfium library is loaded, InitializeViewer creates the
 * control and binds the view model, and LoadDocument later fills _pdfDocument and
 * _alvatecPdfWrapper on the main dispatcher. Text queries go through the SdmPdfPage objects the
 * control builds for this host, while table searches go through the wrapper; after a table is
 * found, that page's table data is parsed so a data cell can be matched to the word it overlaps
 * most. Many getters catch failures and return 0, an empty string or an empty list, which is also
 * what they return before a document has loaded.
 */
using EvtaTra.Utilities;
using BelreVo.Interop.AlvatecAcroWrapper;
using BelreVo.Interop.FDSSettingsDLL;
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.Pdf.SdmPdfium;
using BelreVo.SDM.WPF.Manager;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.Model.Interface;
using BelreVo.SDM.WPF.ViewModels;
using BelreVo.SDM.WPF.ViewModels.Document;
using PdfiumViewer;
using SDMUtilities.Utilities;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Threading;
using DMUtilities;
using DMVBLibB;
using BelreVo.SDM.Lib.Utilities;

namespace BelreVo.SDM.WPF.Controls.Document
{
    public class PdfiumDocumentViewer : DocumentViewer, ITextHighlighter, IPdfHost, IPdfTableInfoExtractor
    {
        /// <summary>
        /// Created in the constructor with this viewer as its highlighter; the table highlight
        /// methods add and clear their rectangles through it.
        /// </summary>
        public readonly TextHighlightingManager TextHighlightingManager;
        /// <summary>
        /// Null until the first successful LoadDocument, then replaced on every successful load.
        /// </summary>
        private AdobePluginWrapper _alvatecPdfWrapper;
        /// <summary>
        /// The open document, null until a file opens successfully; NumPages and the page size
        /// methods read it, and Dispose releases it.
        /// </summary>
        private IPdfDocument _pdfDocument;
  
        /// <summary>
        /// Created in InitializeViewer; before that, members that catch exceptions fall back to
        /// their defaults.
        /// </summary>
        public SdmPdfiumViewer ActiveXPdfViewer
        {
            get;
            private set;
        }

        /// <summary>
        /// Returns an empty string when the control cannot supply a path, for example before
        /// InitializeViewer has run.
        /// </summary>
        public string DocumentPath
        {
            get
            {
                try
                {
                    return this.ActiveXPdfViewer.FilePath;
                }
                catch (Exception ex)
                {
                    Logger.LogError("Failed to get document path", ex);
                    return "";
                }
            }
        }

        /// <summary>
        /// Exposed as a whole percentage while the control stores a factor: a control zoom of 1.25
        /// reads as 125, 0.333 rounds to 33, and setting 150 stores 1.5.
        /// </summary>
        public int Zoom
        {
            get
            {
                try
                {
                    return (int)(Math.Round(((PanningZoomingScrollControl)this.ActiveXPdfViewer).Zoom * 100.00));
                }
                catch (Exception ex)
                {
                    Logger.LogDebug("Failed to get current zoom", ex);
                    return 100;
                }
            }
            set
            {
                try
                {
                    ((PanningZoomingScrollControl)this.ActiveXPdfViewer).Zoom = value / 100.00;
                }
                catch (Exception ex)
                {
                    Logger.LogDebug("Failed to set current zoom", ex);                    
                }
            }
        }

        /// <summary>
        /// Reads fall back to 0 on failure; writes go straight to the control without a catch.
        /// </summary>
        public int CurrentPage
        {
            get
            {
                try
                {
                    return this.ActiveXPdfViewer.Page;
                }
                catch (Exception ex)
                {
                    Logger.LogDebug("Failed to get Current Page number", ex);
                    return 0;
                }
            }
            set
            {
                this.ActiveXPdfViewer.Page = value;
            }
        }

        /// <summary>
        /// Maps the rotation of the control's view to degrees through GetDegreesFromPdfRotation,
        /// with 0 when the read fails.
        /// </summary>
        public int CurrentPageOrientation
        {
            get
            {
                try
                {
                    return GetDegreesFromPdfRotation(this.ActiveXPdfViewer.Rotation);
                }
                catch(Exception ex)
                {
                    Logger.LogDebug("Failed to get CurrentPageOrientation", ex);
                    return 0;
                }
            }
        }

        /// <summary>
        /// Any rotation value outside the four listed cases is treated as 0 degrees.
        /// </summary>
        private int GetDegreesFromPdfRotation(PdfRotation rotation)
        {
            switch(rotation)
            {
                case PdfRotation.Rotate0:
                    return 0;
                case PdfRotation.Rotate90:
                    return 90;
                case PdfRotation.Rotate180:
                    return 180;
                case PdfRotation.Rotate270:
                    return 270;
                default:
                    return 0;
            }
        }

        /// <summary>
        /// Gives 0 while no document is loaded, because _pdfDocument is still null.
        /// </summary>
        public int NumPages
        {
            get
            {
                try
                {
                    return _pdfDocument?.PageCount ?? 0;
                }
                catch (Exception ex)
                {
                    Logger.LogDebug("Failed to get number of pages", ex);
                    return 0;
                }
            }
        }

        /// <summary>
        /// Reported as the source name by GetAllPageInfo and GetSource.
        /// </summary>
        const string PdfHostName = "PdfiumViewer";

        /// <summary>
        /// Runs once per process before the first instance is created, so the Pdfium library is in
        /// place before any control is built.
        /// </summary>
        static PdfiumDocumentViewer()
        {
            PdfiumUtilities.EnsurePdfiumDllLoaded();
        }

        public PdfiumDocumentViewer(DocumentViewModel document) : base(document)
        {
            TextHighlightingManager = new TextHighlightingManager(this);
        }

        /// <summary>
        /// Steps run in a fixed order: the view model must implement IKeyValidator, the control is
        /// created and made the child, its handle is created, the validator is attached, and only
        /// then is the view model bound and its URL loaded. Any exception, including the one thrown
        /// for a view model without IKeyValidator, is logged as a warning and the viewer stays
        /// without a document.
        /// </summary>
        protected override void InitializeViewer()
        {
            try
            {
                if (!(Document is IKeyValidator))
                {
                    throw new Exception(string.Format("The {0}'s {1} must implement {2}", typeof(PdfiumDocumentViewer), typeof(DocumentViewModel), typeof(IKeyValidator)));
                }

                this.ActiveXPdfViewer = new SdmPdfiumViewer();
                this.Child = ActiveXPdfViewer;
                // Creates the WinForms control and its handle now rather than waiting for it to be
                // shown.
                this.ActiveXPdfViewer.CreateControl();
                this.ActiveXPdfViewer.KeyValidator = (IKeyValidator)this.Document;

                this.Document.BindToDocumentViewer(this);

                this.LoadDocument(this.Document.DocumentDefinition.Url);
            }
            catch (Exception ex)
            {
                Logger.LogWarning("Failed to initialize PDF viewer", ex);
            }
        }

        /// <summary>
        /// Queues the work on the main dispatcher at Background priority, so it returns at once and
        /// the file opens only after higher-priority dispatcher work has run.
        /// </summary>
        public void LoadDocument(string path)
        {
            AppEnvironment.BeginInvokeOnMainDispatcher(() => {
                
                // The file is opened with the escaped path, but the change notification below
                // builds its Uri from the path as given.
                var escapedPath = EscapeDocNameParameter(path);
                var document = this.ActiveXPdfViewer.OpenFile(escapedPath);

                // When the control cannot open the file, the earlier document and wrapper stay in
                // place and no loading or change event is raised.
                if (document == null)
                {
                    return;
                }

                this._pdfDocument = document;
                // Each newly loaded document starts fitted to the viewer's height.
                ActiveXPdfViewer.ZoomMode = PdfViewerZoomMode.FitHeight;
                // A new wrapper is made for each loaded document and pointed at this host; until
                // the first load completes, calls that use _alvatecPdfWrapper directly, without a
                // catch, throw.
                _alvatecPdfWrapper = new AdobePluginWrapperClass();
                _alvatecPdfWrapper.SetPdfHost(this);
                OnDocumentLoadingFinished();
                OnDocumentChanged(LinkDocumentType.Pdf, new Uri(path), "");
            },
            DispatcherPriority.Background);
        }

        /// <summary>
        /// Takes the window that holds keyboard focus and checks with IsParentOf whether the
        /// control's handle contains it; any failure is logged and counts as not focused.
        /// </summary>
        public override bool DoesInnerControlHasFocus 
        {
            get
            {
                try
                {
                    var focusHandle = Win.GetFocusHandle();
                    return ActiveXPdfViewer.Handle.IsParentOf(focusHandle);
                }
                catch (Exception ex)
                {
                    Logger.LogError(ex);

                    return false;
                }
            }
        }

        /// <summary>
        /// Skips a control that is already disposed, and logs any other failure instead of
        /// throwing.
        /// </summary>
        public override void FocusOnInnerControl()
        {
            try
            {
                if (!ActiveXPdfViewer.IsDisposed)
                {
                    this.ActiveXPdfViewer.Focus();
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
        }

        public void SaveAs(string path)
        {
            this.ActiveXPdfViewer.SaveAs(path);
        }


        public void Print()
        {
            this.ActiveXPdfViewer.PrintWithDialog();
        }

        /// <summary>
        /// shouldOpenNewWindow is not used; the URL always loads into this viewer.
        /// </summary>
        public override void Navigate(string url, bool shouldOpenNewWindow = true)
        {
            this.LoadDocument(url);
        }

        /// <summary>
        /// Passes this viewer as the host of the page object the control returns.
        /// </summary>
        public SdmPdfPage GetSdmPdfPage(int pageNumber)
        {
            return this.ActiveXPdfViewer.GetSdmPdfPage(pageNumber, this);
        }

        /// <summary>
        /// Asks the wrapper for the orientation and gives 0 when the call fails, which is also the
        /// result before any document has loaded.
        /// </summary>
        public int PageOrientation(int pageNumber)
        {
            int ret = 0;

            try
            {
                ret = _alvatecPdfWrapper.PageOrientation(pageNumber);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }

            return ret;
        }

        /// <summary>
        /// Uses pageNumber directly as an index into PageSizes, so index 0 is the first entry; an
        /// index out of range or a missing document is logged and gives 0.
        /// </summary>
        public float PageWidth(int pageNumber)
        {
            try
            {
                var pageSize = _pdfDocument.PageSizes[pageNumber];

                return pageSize.Width;
            }
            catch (Exception ex)
            {
                Logger.LogError("Unable to get page width", ex);

                return 0.0f;
            }
        }

        /// <summary>
        /// Same lookup and fallbacks as PageWidth, returning the height instead.
        /// </summary>
        public float PageHeight(int pageNumber)
        {
            try
            {
                var pageSize = _pdfDocument.PageSizes[pageNumber];

                return pageSize.Height;
            }
            catch (Exception ex)
            {
                Logger.LogError("Unable to get page height", ex);

                return 0.0f;
            }
        }

        /// <summary>
        /// A null or empty extent, or a page that cannot be obtained, gives an empty list instead
        /// of null, so callers can iterate the result without checking.
        /// </summary>
        public IList<TextExtent> GetLineExtent(TextExtent ext)
        {
            if (ext == null || ext.Empty)
            {
                return new TextExtent[]{};
            }

            var page = GetSdmPdfPage(ext.PageNumber);

            if (page == null)
            {
                Logger.LogWarning("Failed to obtain page: " + ext.PageNumber);
                return new TextExtent[] { };
            }

            var words = page.GetLineOfTextExtent(ext);

            return words;
        }

        /// <summary>
        /// Same guards as the single-argument overload; direction and skip are passed unchanged to
        /// the page, which chooses the line.
        /// </summary>
        public IList<TextExtent> GetLineExtent(TextExtent target, Direction direction, int skip)
        {
            if (target == null || target.Empty)
            {
                return new TextExtent[] { };
            }

            var page = GetSdmPdfPage(target.PageNumber);
            if (page == null)
            {
                Logger.LogWarning("Failed to obtain page: " + target.PageNumber);
                return new TextExtent[] { };
            }
            var words = page.GetLineOfTextExtent(target, direction, skip);

            return words;
        }

        /// <summary>
        /// Uses only the extent's location rectangle.
        /// </summary>
        public void ScrollIntoView(TextExtent extent)
        {
            ScrollIntoView(extent.Location);
        }

        /// <summary>
        /// Scrolls twice with zero-size rectangles, first to the bottom-left corner and then to the
        /// top-left one, both converted from PDF page coordinates to control coordinates. Because
        /// the top corner is scrolled to last, it is the edge left in view when the whole rectangle
        /// cannot fit.
        /// </summary>
        public void ScrollIntoView(PageRect location)
        {
            if (location.Empty)
            {
                return;
            }

            var bottomLeft = this.ActiveXPdfViewer.PointFromPdf(
                new PdfPoint(
                    location.Page,
                    new PointF((float)location.Left, (float)location.Bottom)
                )
            );

            var bottomRect = new System.Drawing.Rectangle(bottomLeft, new System.Drawing.Size(0, 0));

            this.ActiveXPdfViewer.ScrollIntoView(bottomRect);

            var topLeft = this.ActiveXPdfViewer.PointFromPdf(
                new PdfPoint(
                    location.Page,
                    new PointF((float)location.Left, (float)location.Top)
                )
            );

            var topRect = new Rectangle(topLeft, new System.Drawing.Size(0, 0));
            this.ActiveXPdfViewer.ScrollIntoView(topRect);
        }

        // We need to get most overlapped word from XML, since it can't handle incomplete word.
        // Consider case of searching for "The BelreVo logo",
        //                      XML returns 'g' instead of 'logo'.
        // This function which will return PdfWord 'logo' while handling such incomplete cases.
        internal TextExtent GetMatchedTableWordAtLocation(PageRect location, int pageNumber)
        {
            // Starts as TextExtent.Null with an area of 0, so it is returned unchanged when no
            // word overlaps the location.
            TextExtent retTextExtent = TextExtent.Null;
            long overlapArea = 0;
            
            var page = GetSdmPdfPage(pageNumber);

            if (page == null)
            {
                Logger.LogWarning("Failed to obtain page: " + pageNumber);
                return retTextExtent;
            }
            
            // These are the page's table words; FirstDataCellInHighlightedTable relies on
            // LoadTableInformationForPageContainingSelectedTable having parsed them first.
            var Words = page.GetProcessedTableTextExtents();

            for (var i = 0; i < Words.Count; ++i)
            {
                var pgRect = Words[i].Location;
                if (pgRect.IsOverlapped(location))
                {
                    var area = location.OverlappedArea(Words[i].Location);
                    // A word wins only with a strictly larger area, so among equal overlaps the
                    // earliest word is kept: with areas 20, 50 and 50, the first word of area 50
                    // is returned.
                    if (area > overlapArea)
                    {
                        retTextExtent = Words[i];
                        overlapArea = area;
                    }
                }
            }

            return retTextExtent;
        }

        /// <summary>
        /// Runs after a table search succeeds. It takes the page number from the highlighted
        /// table's XML and asks that page to parse its table data if it has not done so yet. An
        /// empty result skips the work, and any failure is logged as a warning, leaving the page
        /// unparsed.
        /// </summary>
        private void LoadTableInformationForPageContainingSelectedTable()
        {
            try
            {
                string xmlHighlightedTableResult = _alvatecPdfWrapper.GetHighlightedTableInXMLString();

                if (string.IsNullOrEmpty(xmlHighlightedTableResult))
                {
                    return;
                }

                var skippedTableExtent = new TextExtent(xmlHighlightedTableResult);
                var page = skippedTableExtent.PageNumber;

                var pdfPage = GetSdmPdfPage(page);
                pdfPage.ParseTableInfoIfNecessary();
            }
            catch (Exception ex)
            {
                Logger.LogWarning("Failed to load table information", ex);
            }   
        }

        /// <summary>
        /// Gives an empty string when the wrapper call fails, including before a document has
        /// loaded.
        /// </summary>
        public string GetPdfTableInXmlString(int pageNumber, int tableIndex)
        {
            string ret = string.Empty;

            try
            {
                ret = _alvatecPdfWrapper.GetPdfTableInXMLString(pageNumber, tableIndex);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }

            return ret;
        }
 
        /// <summary>
        /// Gives 0 when the wrapper call fails, including before a document has loaded.
        /// </summary>
        public int TableCountInPage(int pageNumber)
        {
            int ret = 0;

            try
            {
                ret = this._alvatecPdfWrapper.TablesCount(pageNumber);
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }

            return ret;
        }

        /// <summary>
        /// Turns the wrapper's cell position XML into at most one extent: control characters are
        /// stripped, the XML is deserialized, and a non-blank found text becomes an extent whose
        /// rectangle comes from the l, t, r and b values on page pg. Empty input, blank text or a
        /// parse failure gives an empty list.
        /// </summary>
        List<TextExtent> ParseDataPosInfoXml(string input)
        {
            List<TextExtent> retTextExtent = new List<TextExtent>();

            if (string.IsNullOrEmpty(input))
            {
                return retTextExtent;
            }

            input = iString.ReplaceControlCharacters(input, "");
            // Every occurrence of DIdx, in tags and text alike, becomes FDSINDEXWORDDIdx, matching
            // the name of the type being deserialized.
            input = input.Replace("DIdx", "FDSINDEXWORDDIdx");
            
            try
            {
                using (var xmlStream = new Lib.Utilities.XmlSanitizingStream(input))
                {
                    var serializer = DMUtilities.SerializerFactory.GetSerializer(typeof(BelreVo.SDM.Lib.Models.FDSINDEXWORDDIdx));
                    var idx = (FDSINDEXWORDDIdx)serializer.Deserialize(xmlStream);

                    idx.Found = idx.Found.Trim();

                    if (idx.Found.Length != 0)
                    {
                        Lib.Models.Rect boundingBox = new Lib.Models.Rect(idx.DRect.l, idx.DRect.t, idx.DRect.r, idx.DRect.b);
                        retTextExtent.Add(new TextExtent(idx.Found, new PageRect(boundingBox, idx.pg), idx.r));
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
            return retTextExtent;
        }

        /// <summary>
        /// Calls the wrapper directly, so failures reach the caller instead of being logged.
        /// </summary>
        public string GetHighlightedTableInXmlString()
        {
            return _alvatecPdfWrapper.GetHighlightedTableInXMLString();
        }

        /// <summary>
        /// A null keyword list is passed as an empty array, because the wrapper takes the keywords
        /// by reference as an Array. When a table is found, its page's table data is parsed before
        /// the result is returned.
        /// </summary>
        public bool FirstTable(int startingPageNumber, bool shouldSearchKeywords, IList<string> keywords, bool shouldStartFromLastTable)
        {
            Array keywordsArray = keywords == null ? new string[] {} : keywords.ToArray();
            var ret = _alvatecPdfWrapper.FirstImportantTable(startingPageNumber, shouldSearchKeywords, ref keywordsArray, shouldStartFromLastTable);

            if (ret)
            {
                LoadTableInformationForPageContainingSelectedTable();
            }

            return ret;
        }

        public bool HighlightCurrentCellTable(int pageNumber, TextExtent selectedTextExtent)
        {
            return this._alvatecPdfWrapper.HighLightCurrentCellTable(pageNumber, selectedTextExtent.Location.Xml);
        }

        /// <summary>
        /// Searches from startingPage first and, only if that finds nothing, searches again from
        /// page 0. For example, starting at page 5 with no table found from there on, the second
        /// search covers the document from its start.
        /// </summary>
        public bool TryFindFirstTable(int startingPage, bool shouldSearchKeywords, IList<string> keywords, bool shouldStartFromLastTable)
        {
            return FirstTable(startingPage,shouldSearchKeywords,keywords,shouldStartFromLastTable) || FirstTable(0, shouldSearchKeywords, keywords, shouldStartFromLastTable);  
        }

        /// <summary>
        /// Sends the rectangle as XML and returns the defined table's XML when the wrapper accepts
        /// it; a refusal or an exception gives null.
        /// </summary>
        public string HighlightDefinedTable(PageRect pageRect)
        {
            try
            {
                string definedTableRect = pageRect.Xml;
                if (_alvatecPdfWrapper.ProcessDefinedTable(pageRect.Page, definedTableRect))
                {
                    return _alvatecPdfWrapper.GetDefinedTableInXMLString();
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }
            return null;
        }

        /// <summary>
        /// Same flow as FirstTable, moving to the next table in the given direction; keywords are
        /// copied into an array here without a null check.
        /// </summary>
        public bool NextTable(bool down, bool shouldSearchByKeywords, IList<string> keywords)
        {
            Array keywordsArray = keywords.ToArray();
            var ret = _alvatecPdfWrapper.NextImportantTable(down, shouldSearchByKeywords, ref keywordsArray);


            if (ret)
            {
                LoadTableInformationForPageContainingSelectedTable();
            }

            return ret;
        }

        /// <summary>
        /// Gets the first data cell's position XML from the wrapper, reads it into at most one
        /// extent, and snaps that position to the table word it overlaps most, since the XML can
        /// hold only part of a word. Nothing found, or any failure, gives TextExtent.Null.
        /// </summary>
        public TextExtent FirstDataCellInHighlightedTable()
        {
            try
            {
                var firstDataCellInHighlightedTableResultString = _alvatecPdfWrapper.FirstDataCellInHighlightedTable();
                var textExtents = ParseDataPosInfoXml(firstDataCellInHighlightedTableResultString);

                if (textExtents.Count > 0)
                {
                    var firstTextExtent = textExtents[0];
                    var page = firstTextExtent.PageNumber;
                    var location = firstTextExtent.Location;
                    var retTextExtent = GetMatchedTableWordAtLocation(location, page);

                    return retTextExtent;
                }
            }
            catch (Exception ex)
            {
                Logger.LogError(ex);
            }

            return TextExtent.Null;
        }

        /// <summary>
        /// Logs focus changes only when focus debugging is switched on, at warning level so they
        /// show in normal logs.
        /// </summary>
        protected override void OnLostFocus(RoutedEventArgs e)
        {
            base.OnLostFocus(e);

            if (DebugSettings.ShouldEnableFocusDebugging)
            {
                Logger.LogWarning($"{nameof(PdfiumDocumentViewer)} lost focus");
            }
        }

        protected override void OnGotFocus(RoutedEventArgs e)
        {
            base.OnGotFocus(e);

            if (DebugSettings.ShouldEnableFocusDebugging)
            {
                Logger.LogWarning($"{nameof(PdfiumDocumentViewer)} got focus.");
            }
        }

        /// <summary>
        /// Draws the rectangle in unrotated page coordinates and stores the control's highlight id
        /// on the selection, which UnhightlightTextExtent later uses to remove exactly that
        /// rectangle.
        /// </summary>
        public int HighlightTextExtent(TextSelection selection)
        {
            int highlightId = ActiveXPdfViewer.HighlightRect(
                selection.Location.Page,
                selection.Location.BoundingBox,
                selection.Color,
                SdmPdfiumViewer.RotationFrameOfReference.NotRotated);

            selection.ClientRectangleId = highlightId;

            return highlightId;
        }

        /// <summary>
        /// Removes only the rectangle whose id HighlightTextExtent stored on this selection.
        /// </summary>
        public bool UnhightlightTextExtent(TextSelection selection)
        {
            return ActiveXPdfViewer.UnhighlightRect(selection.ClientRectangleId);
        }

        /// <summary>
        /// Turns the oriented rectangle into a PageRect from its edges and page and highlights it
        /// through TextHighlightingManager in the selection color; the column and keyword methods
        /// below do the same.
        /// </summary>
        public void HighlightTableRect(OrientedPageRect target)
        {
            TextHighlightingManager.AddHighlight(new PageRect(target.left, target.top, target.right, target.bottom, target.page), BorderFillColor.SelectionColor);
        }

        public void HighlightTableColumnRect(OrientedPageRect target)
        {
            TextHighlightingManager.AddHighlight(new PageRect(target.left, target.top, target.right, target.bottom, target.page), BorderFillColor.SelectionColor);
        }

        public void HighlightTableKeywordRect(OrientedPageRect target)
        {
            TextHighlightingManager.AddHighlight(new PageRect(target.left, target.top, target.right, target.bottom, target.page), BorderFillColor.SelectionColor);
        }

        /// <summary>
        /// Clears every highlight TextHighlightingManager tracks, not only the table ones.
        /// </summary>
        public void ClearAllTableHighlighting()
        {
            TextHighlightingManager.UnhighlightAll();
        }

        /// <summary>
        /// Removes the table rectangle the wrapper displays, which is separate from the highlights
        /// kept by TextHighlightingManager.
        /// </summary>
        public void RemoveTableHighlighting()
        {
            _alvatecPdfWrapper.RemoveHighligtedTableRectDisplay();
        }

        public void SuspendAutoRedraw(bool suspend)
        {

        }

        /// <summary>
        /// All three out values are set on every path: to empty strings when the page cannot be
        /// obtained, otherwise to the host name and the page's words and dimension XML.
        /// </summary>
        public void GetAllPageInfo(int lPage, out string sSource, out string sWordsXml, out string sDimensionXml)
        {
            var page = GetSdmPdfPage(lPage);

            if (page == null)
            {
                Logger.LogError("Failed to obtain page at: " + lPage);

                sSource = "";
                sWordsXml = "";
                sDimensionXml = "";

                return;
            }

            sSource = PdfHostName;
            sWordsXml = page.GetContentXml();
            sDimensionXml = page.GetPageDimensionXml();
        }

        public string GetSource()
        {
            return PdfHostName;
        }

        /// <summary>
        /// Gives an empty string, after logging, when the page cannot be obtained.
        /// </summary>
        public string GetPageWordsXml(int lPage)
        {
            var page = GetSdmPdfPage(lPage);

            if (page == null)
            {
                Logger.LogError("Failed to obtain page at: " + lPage);

                return "";
            }

            return page.GetContentXml();
        }

        /// <summary>
        /// Gives an empty string, after logging, when the page cannot be obtained.
        /// </summary>
        public string GetPageDimensionsXml(int lPage)
        {
            var page = GetSdmPdfPage(lPage);

            if (page == null)
            {
                Logger.LogError("Failed to obtain page at: " + lPage);

                return "";
            }

            return page.GetPageDimensionXml();
        }

        /// <summary>
        /// Follows NumPages, so it is 0 before a document loads.
        /// </summary>
        public int GetPageCount()
        {
            return this.NumPages;
        }

        /// <summary>
        /// Releases the document and clears the field before the base class disposes; a failure
        /// here is logged and base disposal still runs.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            try
            {
                _pdfDocument?.Dispose();
                _pdfDocument = null;
            }
            catch (Exception ex)
            {
                Logger.LogError("Failed to dispose PDF document", ex);
            }

            base.Dispose(disposing);
        }
    }
}
