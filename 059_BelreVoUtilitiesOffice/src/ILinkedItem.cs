using System;

namespace BelreVo.Utilities.Office
{
    public interface ILinkedItem
    {
        void SelectIt();
        bool IsSameAs(ILinkedItem cLinkItem);
    }

    public interface ILinkedItemInfo
    {
        string Type { get; }
        string SourceFile { get; }
        string SourceFilePath { get; }
        string LastUpdated { get; }
        string WarningMsg { get; }
    }

    public interface ILinkedItemProvider
    {
        object GetLinkedItems(object source);
    }

    public enum LinkedItemCategory
    {
        /// <summary>
        /// Numeric values must keep their current numbers. Per the existing comments, 1 to 3 must
        /// equal the corresponding external values, so do not reorder.
        /// </summary>
        Invalid = -1,
        Picture = 1,    // these two appear in the same enum val, so this works
        ExcelSheet = 2, // this must align with ExcelSheet's value. we use this enum val, so enum val 1,2,3 must be same as corresponding win32 val.
        ExcelChart,     // Excel Chart
        MsGraphChart,   // MsGraph Chart
        TextLink,       // Hyperlink, probably
        WordTable,      // Word Table (?)
        ExcelChart07,   // It appears Excel 07 has new constants WdLinkType  wdLinkTypeChartExcel12 = 7
        PowerPointTable
    }
}
