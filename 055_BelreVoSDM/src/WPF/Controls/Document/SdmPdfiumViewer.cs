using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Printing;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Windows.Forms;
using EvtaTra.Utilities;
using BelreVo.SDM.WPF.Events;
using PdfiumViewer;
using SDMUtilities.Utilities;
using Rect = System.Windows.Int32Rect;
using BelreVo.SDM.WPF.Model.General;
using BelreVo.SDM.WPF.Model.Interface;
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.Pdf.SdmPdfium;

namespace BelreVo.SDM.WPF.Controls.Document
{
    /// <summary>
    /// PDF viewer control that adds highlight markers, mapping of points across page and viewer
    /// rotation, local or remote loading, saving, printing, and raw mouse and focus events
    /// re-raised as page-point events.
    /// </summary>
    public sealed class SdmPdfiumViewer : PdfRenderer
    {
        public IKeyValidator KeyValidator;

        /// <summary>
        /// Indicates whether the viewer should handle the key as input.
        /// </summary>
        /// <returns>True if the key validator accepts the key for the current mode; otherwise the base behavior.</returns>
        protected override bool IsInputKey(Keys keyData)
        {
            // Keys the validator accepts for the current mode are taken as input, so the control
            // sees them instead of them being used for focus navigation.
            if (KeyValidator != null && KeyValidator.IsValidForCurrentMode(keyData)) { return true; }
            return base.IsInputKey(keyData);
        }

        /// <summary>
        /// Event raised when underlying PDF has been successfully saved
        /// </summary> 
        public event EventHandler DocumentSaved;

        /// <summary>
        /// Event raised upon mouse click
        /// </summary>        
        public event GenericEventHandler<SdmPdfiumViewer,Point> MouseClicked;

        /// <summary>
        /// Event raised upon mouse double click
        /// </summary>
        public event GenericEventHandler<SdmPdfiumViewer,Point> MouseDoubleClicked;

        /// <summary>
        /// Event raised upon mouse movement without any lingering mouse button press/holds
        /// </summary>
        public event GenericEventHandler<SdmPdfiumViewer,Point> MouseMoved;

        /// <summary>
        /// Event raised upon mouse movement while left mouse button is held
        /// </summary>
        public event GenericEventHandler<SdmPdfiumViewer,Point> MouseDragged;

        /// <summary>
        /// Event raised upon mouse left button hold start
        /// </summary>
        public event GenericEventHandler<SdmPdfiumViewer,Point> MouseDown;

        /// <summary>
        /// Event raised upon mouse left button hold release
        /// </summary>
        public event GenericEventHandler<SdmPdfiumViewer,Point> MouseUp;

        protected override void OnMouseUp(MouseEventArgs e)
        {
            base.OnMouseUp(e);
            // The base handler runs first so the subscribers see the control after its own
            // handling is done.
            MouseUp?.Invoke(this, e.Location);
        }

        /// <inheritdoc />
        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            if (SDMUtilities.Utilities.DebugSettings.ShouldEnableMouseDebugging)
            {
                Logger.LogDebug($"PdfViewer - clicked at: {e.Location.ToString()}");
            }
            MouseClicked?.Invoke(this, e.Location);
        }

        /// <inheritdoc />
        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);          
            // A move with the left button held counts as a drag. Moves with any other button, or
            // with none, are raised as MouseMoved.
            if (e.Button == MouseButtons.Left)
            {
                MouseDragged?.Invoke(this, e.Location);
            }
            else
            {
                MouseMoved?.Invoke(this, e.Location);
            }
        }

        /// <inheritdoc />
        protected override void OnMouseDoubleClick(MouseEventArgs e)
        {
            base.OnMouseDoubleClick(e);
            MouseDoubleClicked?.Invoke(this, e.Location);
        }

        /// <summary>
        /// When a mouse button is down, raise the MouseDown event
        /// </summary>
        /// <param name="e"></param>
        protected override void OnMouseDown(MouseEventArgs e)
        {
            base.OnMouseDown(e);
            MouseDown?.Invoke(this, e.Location);
        }

        /// <inheritdoc />
        protected override void OnLostFocus(EventArgs e)
        {
            base.OnLostFocus(e);
            if (SDMUtilities.Utilities.DebugSettings.ShouldEnableFocusDebugging)
            {
                Logger.LogWarning("PdfViewer Lost Focus");
            }
        }

        /// <inheritdoc />
        protected override void OnGotFocus(EventArgs e)
        {
            base.OnGotFocus(e);
            if (SDMUtilities.Utilities.DebugSettings.ShouldEnableFocusDebugging)
            {
                Logger.LogWarning("PdfViewer Got Focus");
            }
        }

        private void OnDocumentSaved()
        {
            DocumentSaved?.Invoke(this, EventArgs.Empty);
        }

        /// <summary>
        /// Get or set the current file path
        /// </summary>
        public string FilePath { get; set; }

        /// <summary>
        /// Pages are cached by number, so repeated calls with the same page return the same
        /// SdmPdfPage instance and its extractor is used only on first creation.
        /// </summary>
        private readonly Dictionary<int, SdmPdfPage> _pageNumberPageMapping = new Dictionary<int, SdmPdfPage>();

        /// <summary>
        /// Draw a rectangle on Pdf viewer
        /// </summary>
        /// <param name="pageNumber">The page to draw the rectangle upon</param>
        /// <param name="boundBox">The bounding box of this rect</param>
        /// <param name="color">The border/neutral fill and mouseover fill color</param>
        /// <param name="relativeRotation">
        /// Orientation of the input ROI.  
        /// As displayed - Caller didn't know of the rotation and this highlight should be displayed
        /// with the viewer's current rotation.
        /// Otherwise - The highlight is rotated to undo the rotation stored in the document
        /// for this page. This rotation is needed to match rect offset info on rotated documents.
        /// </param>
        /// <returns></returns>
        public int HighlightRect(int pageNumber, Lib.Models.Rect boundBox, BorderFillColor color, RotationFrameOfReference relativeRotation)
        {          
            // Bottom goes in the top slot of the rectangle because the y axis is flipped between
            // bottom-left and top-left origins.
            var rect = new RectangleF(
                (float)boundBox.Left,
                // Account for mirroring in y direction (different CoordSys between top-left or bottom-left originated)
                (float)boundBox.Bottom,
                (float)boundBox.Width,
                (float)boundBox.Height);

            var rotation = PdfRotation.Rotate0;
            if (relativeRotation == RotationFrameOfReference.AsDisplayed)
            {
                // With AsDisplayed the marker follows the viewer's current rotation, not the
                // rotation stored in the file.
                rotation = Rotation;
            }
            else
            {
                var pdfRotation = GetRotationFromPdfFile(pageNumber);
                if (pdfRotation != PdfRotation.Rotate0)
                {
                    // A diff from a stored rotation to zero undoes it. For example, a page stored
                    // at 90 gets a marker rotated by -90, which normalizes to 270.
                    rotation = GetDiffRotation(pdfRotation, PdfRotation.Rotate0);
                }
            }

            var pdfMarker = color is FillOnlyColor
                ? new SdmPdfMarker(pageNumber, rect, color.FillColor, rotation)
                : new SdmPdfMarker(pageNumber, rect, color.FillColor, color.BorderColor, 1f, rotation);

            // The returned Id is the only handle UnhighlightRect accepts, so callers must keep it
            // to remove the marker later.
            Markers.Add(pdfMarker);
            return pdfMarker.Id;
        }

        /// <summary>
        /// The rotation is read once per page and cached until a different document is opened
        /// through OpenFile, which clears the cache.
        /// </summary>
        private Dictionary<int, PdfRotation> _cachedPageRotations = new Dictionary<int, PdfRotation>();
        private PdfRotation GetRotationFromPdfFile(int page)
        {
            if (!_cachedPageRotations.TryGetValue(page, out var rotation))
            {
                // Adding after a failed lookup cannot throw for a duplicate key, because
                // TryGetValue has just shown the key is absent.
                rotation = Document.GetRotation(page);
                _cachedPageRotations.Add(page, rotation);
            }
            return rotation;
        }

        /// <summary>
        /// Un-rotate a point from this PdfiumViewer, which will translate the viewer back 
        /// to its actual size and orientation if we had rotated it.
        /// </summary>
        /// <param name="pageNumber"></param>
        /// <param name="point"></param>
        /// <returns></returns>
        public PointF UnRotate(int pageNumber, PointF point)
        {
            var currentViewerRotation = Rotation;
            var actualPageSize = Document.PageSizes[pageNumber];
            // At 90 or 270 degrees the viewer shows the page with width and height swapped, so the
            // complement math has to use the displayed size.
            var viewablePageSize = IsLandscape(currentViewerRotation)
                ? new SizeF(actualPageSize.Height, actualPageSize.Width)
                : actualPageSize;
            var pdfRotation = GetRotationFromPdfFile(pageNumber);
            // Viewer rotation and stored page rotation are added and then normalized. For example,
            // a viewer at 270 on a page stored at 180 gives 450, which becomes 90, and the diff
            // undoing it is 270.
            var combinedRotation = PdfiumUtilities.ToPdfRotation((int)currentViewerRotation + (int)pdfRotation);
            var diffNeeded = GetDiffRotation(combinedRotation, PdfRotation.Rotate0);
            return GetRotatedPoint(point, viewablePageSize, diffNeeded);
        }

        private static PdfRotation GetDiffRotation(PdfRotation oldRotation, PdfRotation newRotation)
        {
            return PdfiumUtilities.ToPdfRotation((int)newRotation - (int)oldRotation);
        }

        private static PointF GetRotatedPoint(PointF orig, SizeF pageSize, PdfRotation rotationToApply)
        {
            if (rotationToApply == PdfRotation.Rotate0)
            {
                return orig;
            }

            var x = orig.X;
            var y = orig.Y;
            // The complements measure the distance from the far edge. For example, x=100 on a page
            // 600 wide gives 500.
            var xComplement = pageSize.Width - orig.X;
            var yComplement = pageSize.Height - orig.Y;

            switch (rotationToApply)
            {
                case PdfRotation.Rotate90:
                    // A 90-degree turn swaps the axes and mirrors the old x. On a 600x800 page,
                    // the point (100, 200) becomes (200, 500).
                    return new PointF(y, xComplement);
                case PdfRotation.Rotate180:
                    return new PointF(xComplement, yComplement);
                case PdfRotation.Rotate270:
                    return new PointF(yComplement, x);
                default:
                    return orig;
            }
        }

        private static bool IsLandscape(PdfRotation rotation)
        {
            return rotation == PdfRotation.Rotate90 || rotation == PdfRotation.Rotate270;
        }

        /// <summary>
        /// Clear rect highlighting
        /// </summary>
        /// <param name="rectId">The rectangle identifier returned from calling 
        /// HighlightRect </param>
        /// <returns></returns>
        public bool UnhighlightRect(int rectId)
        {
            // Only SdmPdfMarker entries are matched. Markers of other types in the collection are
            // never removed by this method.
            var pdfMarker = Markers
                .Where(m => m is SdmPdfMarker && ((SdmPdfMarker)m).Id == rectId)
                .FirstOrDefault();
            
            if (pdfMarker != null)
            {
                Markers.Remove(pdfMarker);
                return true;
            }

            Logger.LogWarning($"Failed to clear highlighting of id:{rectId} and current rect count: {Markers.Count}");
            return false;
        }

        /// <summary>
        /// Open a PDF file (physical path or URL)
        /// </summary>
        /// <param name="filePath">Physical file path or URL</param>
        /// <param name="password">Not used</param>
        /// <returns></returns>
        public IPdfDocument OpenFile(string filePath, string password = null)
        {
            // The progress bar scope covers the download and the load, and it is disposed on every
            // return path.
            using(AppEnvironment.Instance.ShowAsyncProgressBar())
            {
                IPdfDocument doc = null;
                try
                {
                    // FilePath is cleared first, so a failed load never leaves the old path paired
                    // with a new or missing document.
                    FilePath = string.Empty;
                    doc = Load(this, new Uri(filePath));
                    // Only a non-null document reaches Load and FilePath. On any exception, null
                    // is returned instead of the error being thrown.
                    if (doc == null) { return null; }
                    Load(doc);
                    _cachedPageRotations.Clear();
                    _pageNumberPageMapping.Clear();
                    FilePath = filePath;
                    return doc;
                }
                catch(Exception ex)
                {
                    Logger.LogError("Pdfium viewer failed to open file " + filePath, ex);
                    try
                    {
                        // A failure while disposing the partly loaded document is swallowed, so
                        // the original error stays the one that gets logged.
                        doc?.Dispose();
                    }
                    catch {}
                }
                return null;
            }
        }

        private static PdfDocument Load(IWin32Window owner, Uri uri)
        {
            if (owner == null)
                throw new ArgumentNullException("owner");
            if (uri == null)
                throw new ArgumentNullException("uri");

            byte[] fileBuffer = null;

            if (uri.IsFile)
            {
                // Local paths are loaded straight from disk. Only non-file URIs are downloaded.
                return PdfDocument.Load(owner, uri.LocalPath);
            }
            // TLS 1.2 is added to the protocols already enabled for the whole process, without
            // removing any of them.
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls12;
            using(WebClient client = DocumentHelper.GetProxyCapableWebClient())
            {
                CookieContainer cookieContainer = DocumentHelper.GetUriCookieContainer(uri);
                // Cookies stored for this URI are sent with the request, so downloads that need a
                // session can succeed.
                client.Headers.Add(HttpRequestHeader.Cookie, cookieContainer.GetCookieHeader(uri));
                DocumentHelper.RunWithProxyHandling(() =>
                {
                    fileBuffer = client.DownloadData(uri.OriginalString);
                }, client.Proxy);
            }
            if(fileBuffer == null)
            {
                // fileBuffer stays null only if the proxy-handling wrapper returns without the
                // download having run.
                throw new Exception("Could not access file " + uri.OriginalString);
            }
            // The whole file is held in memory, and the stream is given to the document rather
            // than disposed here.
            var stream = new MemoryStream(fileBuffer);
            return PdfDocument.Load(owner, stream);
        }

        /// <summary>
        /// Get the page coordinate (may not be in pdf point unit if zoomed or rotated)
        /// </summary>
        /// <param name="screenLocation"></param>
        /// <returns></returns>
        public PageCoordinate GetPageCoordinate(Point screenLocation)
        {
            // The location depends on the current zoom and rotation, so it is not necessarily in
            // PDF points.
            var pdfPoint = PointToPdf(screenLocation);
            return new PageCoordinate(pdfPoint.Page, pdfPoint.Location.X, pdfPoint.Location.Y, screenLocation);
        }

        public SdmPdfPage GetSdmPdfPage(int pageNumber, IPdfTableInfoExtractor extractor)
        {
            try
            {
                // A negative page number yields null. Any exception, including the one for a
                // missing document, is logged and also yields null.
                if (pageNumber < 0 )
                {
                    return null;
                }

                // Return the cached page if it has already been created
                if(_pageNumberPageMapping.ContainsKey(pageNumber))
                {
                    return _pageNumberPageMapping[pageNumber];
                }

                var pdfDoc = Document;
                if(pdfDoc == null)
                {
                    throw new Exception("No PdfDocument object available");
                }
                var sdmPdfPage = new SdmPdfPage(pdfDoc, pageNumber, extractor);
                _pageNumberPageMapping.Add(pageNumber, sdmPdfPage);

                return sdmPdfPage;
            }
            catch(Exception ex)
            {
                Logger.LogWarning("Failed to parse SdmPdfPage at page: " + pageNumber, ex);
                return null;
            }
        }

        public int GetCurrentPageNumber()
        {
            return base.Page;
        }

        /// <summary>
        /// Save the PDF to a new file. We will generally be saving a 
        /// mutated version of the original file opened by the Pdfium viewer
        /// to a new local path and moving on to the next operation.
        /// </summary>
        /// <param name="fileName">The file name.</param>
        public void SaveAs(string fileName)
        {
            // DocumentSaved is raised only after Save returns. If Save throws, the event is not
            // raised.
            Document.Save(fileName);
            OnDocumentSaved();
        }

        /// <summary>
        /// Vanilla print with dialog call
        /// </summary>
        public void PrintWithDialog()
        {
            // The print document is disposed after the dialog closes, whether or not the user
            // printed.
            using (var doc = Document.CreatePrintDocument())
            {
                using (var printDialog = new PrintDialog())
                {                  
                    printDialog.AllowSomePages = true;
                    printDialog.Document = doc;
                    if (printDialog.ShowDialog() == DialogResult.OK)
                    {
                        doc.Print();
                    }
                }
            }
        }

        public enum RotationFrameOfReference
        {
            /// <summary>
            /// NotRotated means the coordinates are given against the unrotated page, so the
            /// rotation stored in the file is undone.
            /// </summary>
            NotRotated = 0,
            AsDisplayed = 1
        }

        public enum RotationLayers
        {
            PageRotation = 0,
            ViewerRotation = 1,
            CombinedRotation = 2
        }
    }
}
