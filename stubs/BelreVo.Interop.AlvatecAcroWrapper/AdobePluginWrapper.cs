// Stand-in for BelreVo.Interop.AlvatecAcroWrapper, the native PDF table finder that the source
// document manager's PDF viewer drives (important tables, keyword search, defined tables). The
// engine is not rebuilt: this plain stand-in finds no table, so the viewer's table commands answer
// "none" and its text selection goes on as before.
using System;

namespace BelreVo.Interop.AlvatecAcroWrapper
{
    /// <summary>A rectangle on a page, as the table finder reports it.</summary>
    public struct OrientedPageRect
    {
        public int left;
        public int top;
        public int right;
        public int bottom;
        public int page;
    }

    /// <summary>What the table finder calls back on the viewer that hosts the document.</summary>
    public interface IPdfHost
    {
        int GetPageCount();

        string GetPageWordsXml(int lPage);

        string GetPageDimensionsXml(int lPage);

        void HighlightTableRect(OrientedPageRect target);

        void ClearAllTableHighlighting();
    }

    /// <summary>The table finder.</summary>
    public interface AdobePluginWrapper
    {
        void SetPdfHost(IPdfHost host);

        int PageOrientation(int pageNumber);

        int TablesCount(int pageNumber);

        string GetPdfTableInXMLString(int pageNumber, int tableIndex);

        string GetHighlightedTableInXMLString();

        bool FirstImportantTable(int startingPageNumber, bool searchKeywords, ref Array keywords, bool startFromLastTable);

        bool NextImportantTable(bool down, bool searchKeywords, ref Array keywords);

        bool HighLightCurrentCellTable(int pageNumber, string cellXml);

        bool ProcessDefinedTable(int pageNumber, string definedTableRectXml);

        string GetDefinedTableInXMLString();

        string FirstDataCellInHighlightedTable();

        void RemoveHighligtedTableRectDisplay();
    }

    /// <summary>The table finder's stand-in: a document here has no tables.</summary>
    public class AdobePluginWrapperClass : AdobePluginWrapper
    {
        public void SetPdfHost(IPdfHost host)
        {
        }

        public int PageOrientation(int pageNumber) => 0;

        public int TablesCount(int pageNumber) => 0;

        public string GetPdfTableInXMLString(int pageNumber, int tableIndex) => string.Empty;

        public string GetHighlightedTableInXMLString() => string.Empty;

        public bool FirstImportantTable(int startingPageNumber, bool searchKeywords, ref Array keywords, bool startFromLastTable) => false;

        public bool NextImportantTable(bool down, bool searchKeywords, ref Array keywords) => false;

        public bool HighLightCurrentCellTable(int pageNumber, string cellXml) => false;

        public bool ProcessDefinedTable(int pageNumber, string definedTableRectXml) => false;

        public string GetDefinedTableInXMLString() => string.Empty;

        public string FirstDataCellInHighlightedTable() => string.Empty;

        public void RemoveHighligtedTableRectDisplay()
        {
        }
    }
}
