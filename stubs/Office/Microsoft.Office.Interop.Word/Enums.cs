// Stands in for Office (Word): the enumerations that the model and the parts name.
namespace Microsoft.Office.Interop.Word
{
    public enum WdInformation
    {
        wdHorizontalPositionRelativeToPage = 5,
        wdVerticalPositionRelativeToPage = 6,
        wdWithInTable = 12
    }

    public enum WdInlineShapeType
    {
        wdInlineShapeEmbeddedOLEObject = 1,
        wdInlineShapeLinkedOLEObject = 2,
        wdInlineShapePicture = 3
    }

    public enum WdViewType
    {
        wdNormalView = 1,
        wdOutlineView = 2,
        wdPrintView = 3,
        wdPrintPreview = 4,
        wdMasterView = 5,
        wdWebView = 6,
        wdReadingView = 7
    }

    public enum WdSelectionType
    {
        wdNoSelection = 0,
        wdSelectionIP = 1,
        wdSelectionNormal = 2,
        wdSelectionInlineShape = 7,
        wdSelectionShape = 8
    }

    public enum WdUnderline
    {
        wdUnderlineNone = 0,
        wdUnderlineSingle = 1
    }

    public enum WdSaveFormat
    {
        wdFormatDocument = 0,
        wdFormatText = 2,
        wdFormatHTML = 8
    }

    /// <summary>Reading order; callers read an Excel cell's by this name.</summary>
    public enum XlReadingOrder
    {
        xlContext = -5002,
        xlLTR = -5003,
        xlRTL = -5004
    }

    /// <summary>A colour as red, green and blue (0xBBGGRR); automatic, the default.</summary>
    public enum WdColor
    {
        wdColorAutomatic = -16777216
    }

    /// <summary>A table's outside borders.</summary>
    public enum WdBorderType
    {
        wdBorderTop = -1,
        wdBorderLeft = -2,
        wdBorderBottom = -3,
        wdBorderRight = -4
    }

    public enum WdLineStyle
    {
        wdLineStyleNone = 0,
        wdLineStyleSingle = 1
    }

    /// <summary>A border's width, in eighths of a point.</summary>
    public enum WdLineWidth
    {
        wdLineWidth050pt = 4,
        wdLineWidth225pt = 18
    }

    /// <summary>A page's orientation.</summary>
    public enum WdOrientation
    {
        wdOrientPortrait = 0,
        wdOrientLandscape = 1
    }
}
