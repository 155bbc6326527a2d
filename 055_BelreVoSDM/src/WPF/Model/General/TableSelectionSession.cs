/*
 * A drag session that draws one plain rectangle between the press and drag points for table
 * selection. Each Draw replaces the previous rectangle. GetUnrotatedPageRect maps the same two
 * corners back to the unrotated page frame and rounds them to integer points for the caller.
 */
using System.Drawing;
using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.WPF.Controls.Document;

namespace BelreVo.SDM.WPF.Model.General
{
    public class TableSelectionSession : SelectionSession
    {
        private readonly RectangleSelector _tableSelection;

        public TableSelectionSession(PdfiumDocumentViewer viewer, SdmPdfiumViewer pdfControl) : base(viewer, pdfControl)
        {
            _tableSelection = new RectangleSelector(pdfControl);
        }

        public override void Clear()
        {
            base.Clear();
            _tableSelection.Clear();
        }

        protected override void Draw()
        {
            // Super simple rect. That's it. Add a new rectangle and stop.
            var r = new Rect(StartPoint, EndPoint);
            // Passing true clears the earlier rectangle first, so at most one rectangle is shown.
            // AsDisplayed is used because the corners are in the displayed, possibly rotated,
            // frame.
            _tableSelection.Select(Page, r, BorderFillColor.TableHighlightColor, true, SdmPdfiumViewer.RotationFrameOfReference.AsDisplayed);
        }

        public PageRect? GetUnrotatedPageRect()
        {
            // This returns null when either point is missing, the points are on different pages,
            // or the page is -1.
            if (!IsValidSelection())
            {
                return null;
            }
            var pdfPointf1 = _control.UnRotate(Page, StartPoint);
            var pdfPointf2 = _control.UnRotate(Page, EndPoint);
            // Point.Round rounds each unrotated coordinate to the nearest integer.
            var sr = new BelreVo.SDM.Lib.Models.Rect(Point.Round(pdfPointf1), Point.Round(pdfPointf2));
            return new PageRect(sr, Page);
        }
    }
}
