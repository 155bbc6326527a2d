/*
 * Wraps a DMLinkLibB iSource created new from an unlocked library object, exposing its PDF
 * location fields, source app, context, document definition and stored value. SetSourceProperties
 * fills all of these in one pass from a text extent and finishes by storing the text as the value.
 * The document definition is wrapped lazily and kept in a field, so repeated reads return the same
 * DocDefnWrapper.
 */
using System;
using DMLinkLibB;
using BelreVo.SDM.Lib.Models;
using iSourceType = DMLinkLibB.iSource.SelectionMode;
using SDMUtilities.Models;
using System.Globalization;

namespace BelreVo.SDM.BeldeRix
{
    public class SourceWrapper : IDisposable
    {
        private DocDefnWrapper _docDefnWrapper;

        /// <summary>
        /// Public and settable so other code can swap in an iSource returned by the library;
        /// Dispose sets it to null.
        /// </summary>
        public iSource LinkSource { get; set; }

        public SourceWrapper()
        {
            var linkLibWrapper = new LinkLibWrapper();
            LinkSource = linkLibWrapper.LinkLibPublic.NewSource();
        }

        public int PDFPageNumber
        {
            get => LinkSource.PDFPageNumber;
            set => LinkSource.PDFPageNumber = value;
        }

        public iSource.PdfVersions PDFVersion
        {
            get => LinkSource.PDFVersion;
            set => LinkSource.PDFVersion = value;
        }

        public iSource.SelectionMode PDFSelectionMode
        {
            get => LinkSource.PDFSelectionMode;
            set => LinkSource.PDFSelectionMode = value;
        }

        public int PDFRectBottom
        {
            get => LinkSource.PDFRectBottom;
            set => LinkSource.PDFRectBottom = value;
        }

        public int PDFRectLeft
        {
            get => LinkSource.PDFRectLeft;
            set => LinkSource.PDFRectLeft = value;
        }

        public int PDFRectRight
        {
            get => LinkSource.PDFRectRight;
            set => LinkSource.PDFRectRight = value;
        }

        public int PDFRectRotation
        {
            get => LinkSource.PDFRectRotation;
            set => LinkSource.PDFRectRotation = value;
        }

        public int PDFRectTop
        {
            get => LinkSource.PDFRectTop;
            set => LinkSource.PDFRectTop = value;
        }
        
        public SdmSourceApp SourceApp
        {
            set => LinkSource.SourceApp = (iLinkLibConst.dmSourceApp)value;
        }

        public string Context
        {
            get => LinkSource.Context;
            set => LinkSource.Context = value;
        }

        public DocDefnWrapper DocDefn
        {
            get
            {
                if (_docDefnWrapper == null)
                {
                    // The new DocDefnWrapper first creates its own iDocDefn, which is immediately
                    // replaced by the one held by LinkSource, so the wrapper and the source share
                    // the same definition.
                    _docDefnWrapper = new DocDefnWrapper();
                    _docDefnWrapper.DocDefn = LinkSource.DocDefn;
                }

                return _docDefnWrapper;
            }
            set
            {
                _docDefnWrapper = value;

                // A null value clears the cached wrapper but leaves LinkSource.DocDefn as it was,
                // so the next read wraps the existing definition again.
                if (!(_docDefnWrapper is DocDefnWrapper docDef))
                    return;

                LinkSource.DocDefn = docDef.DocDefn;
            }
        }

        /// <summary>The value stored in the source, as it was set.</summary>
        public object UpdateValue => get_UpdateValue(false, false, "", default(DateTime));

        /// <summary>The source's value as text (empty when none is stored).</summary>
        public string Text => UpdateValue?.ToString() ?? string.Empty;

        public object get_UpdateValue(bool attemptNumeric, bool onlyNumeric, string updateUser, DateTime updateTime) => 
            LinkSource.get_UpdateValue(attemptNumeric, onlyNumeric, updateUser, updateTime);
        public void set_UpdateValue(bool attemptNumeric, bool onlyNumeric, string updateUser, DateTime updateTime, CultureInfo cultreForParsing, object __p5) => 
            LinkSource.set_UpdateValue(attemptNumeric, onlyNumeric, updateUser, updateTime, cultreForParsing, __p5);

        public void SetSourceProperties(
            TextExtent textExtent,
            bool isFdstp2Url,
            DocDefnWrapper docDefn,
            bool shouldAttemptNumeric,
            CultureInfo cultureInfoForParsing,
            string text,
            iSourceType mode = default(iSourceType))
        {
            // Every source set up here is marked as Pdfium. textExtent must not be null, because
            // its Location is read right away.
            PDFVersion = iSource.PdfVersions.Pdfium;
            PDFSelectionMode = mode;
            PDFPageNumber = textExtent.Location.Page;

            // A flowing extent uses its start and end points as the rectangle corners: start (10,
            // 20) and end (110, 40) give left 10, top 20, right 110 and bottom 40. Any other
            // extent takes its Location bounds.
            if (textExtent is FlowingTextExtent)
            {
                var textRange = textExtent as FlowingTextExtent;
                PDFRectLeft = textRange.Start.X;
                PDFRectTop = textRange.Start.Y;
                PDFRectRight = textRange.End.X;
                PDFRectBottom = textRange.End.Y;
            }
            else
            {
                PDFRectLeft = textExtent.Location.Left;
                PDFRectTop = textExtent.Location.Top;
                PDFRectRight = textExtent.Location.Right;
                PDFRectBottom = textExtent.Location.Bottom;
            }

            PDFRectRotation = textExtent.PageRotation;
            // Picks the online PDF link app when isFdstp2Url is true and the plain PDF link app
            // otherwise.
            SourceApp = isFdstp2Url ? SdmSourceApp.FNSourceAppPDFLinkOnline : SdmSourceApp.FNSourceAppPDFLink;
            DocDefn = docDefn;
            // Stores the value last, after DocDefn and SourceApp are set. onlyNumeric is false,
            // cultureInfoForParsing is passed for parsing, and text goes in as the final value
            // argument.
            set_UpdateValue(shouldAttemptNumeric, false, "", default(DateTime), cultureInfoForParsing, text);
        }

        public void Dispose()
        {
            _docDefnWrapper = null;
            LinkSource = null;
        }
    }
}
