namespace DMInterfaces
{
    /// <summary>
    /// Defines an interface for data associated with Excel cells referenced from DataMiner (DM) apps.
    /// </summary>
    public interface IExcelCellInfo
    {
        /// <summary>
        /// Sheet name associated with the DM link in the referenced cell.
        /// </summary>
        string SheetName { get; }

        /// <summary>
        /// Column in which a DM link is referenced.
        /// </summary>
        string CellColumn { get; }

        /// <summary>
        /// Row in which a DM link is referenced.
        /// </summary>
        string CellRow { get; }

        /// <summary>
        /// Address of the referenced cell; see also 'ExternalAddress'.
        /// </summary>
        string CellAddress { get; }

        /// <summary>
        /// Cell address with '<DOCUMENT CODE NAME>!' included at the front.
        /// </summary>
        string ExternalAddress { get; }

        /// <summary>
        /// Excel range object referencing a cell that contains a DM link.
        /// </summary>
        object Range { get; }

        /// <summary>
        /// Range is typed as object to carry an Excel COM range without a compile-time dependency
        /// on the interop types.
        /// </summary>
        bool IsInRange(object range);

        /// <summary>
        /// Will auto-color a cell if a DM link was created with AutoColor on
        /// </summary>
        void AutoColorCellIfAutoColorOnEntry();
    }
}
