using Microsoft.Office.Interop.Excel;

namespace BelreVo.TaskPane.Lib.Excel
{
    /// <summary>
    /// Represents a block of cells to be spit out to the Excel worksheet. Cells do not have to be arranged into a rectangle, but
    /// any empty values will be unmapped and will retain their existing values when the block is written.
    /// </summary>
    public interface IExcelOutputArea
    {
        /// <summary>
        /// The leftmost column of the area, in its current position.
        /// </summary>
        int Column { get; }

        /// <summary>
        /// The top row of the area, in its current position.
        /// </summary>
        int Row { get; }

        /// <summary>
        /// The number of columns the area covers.
        /// </summary>
        int Width { get; }

        /// <summary>
        /// The number of rows the area covers.
        /// </summary>
        int Height { get; }      

        /// <summary>
        /// The entire range of the block.
        /// </summary>
        object[] Contents { get; }

        /// <summary>
        /// Array formulas should use hard coded dimensions. This will be set if the array is beyond those dimensions
        /// before output, so the ToString method can throw an informative exception.
        /// </summary>
        bool IsArray { get; set; }


        /// <summary>
        /// Sets the format for all elements in the area (default ""). Note that this will be overridden by
        /// any per-cell formats and also possibly the default text format of the sheet.
        /// </summary>
        string NumberFormat { get; set; }

        /// <summary>
        /// Sets whether or not to set the width to the standard size required for data or references
        /// </summary>
        bool SetStandardWidth { get; set; }

        /// <summary>
        /// If SetSTandardWidth returns true then this setting wil indicate what width to use
        /// </summary>
        double StandardWidth { get; set; }

        /// <summary>
        /// Separate from Contents, so callers can test for content without reading the array.
        /// </summary>
        bool HasContent { get; }

        /// <summary>
        /// Flip the values of the Width and Height, which has the effect of flipping it diagonally.
        /// </summary>
        void Flip();

        /// <summary>
        /// Moves the area, so Row and Column change, since both describe its current position.
        /// </summary>
        void ShiftPosition(int rowShift, int columnShift);

        /// <summary>
        /// Returns an Excel interop Range, a COM object held by the caller.
        /// </summary>
        Range GenerateRangeObject();

        /// <summary>
        /// Redeclared so the contract lists it; an implementer's public ToString override satisfies
        /// it.
        /// </summary>
        string ToString();
        
        /// <summary>
        /// Pairs with GetSmallestAreaInBounds below.
        /// </summary>
        bool OutOfBounds();

        IExcelOutputArea GetSmallestAreaInBounds();

        /// <summary>
        /// Takes an explicit size limit, unlike GetSmallestAreaInBounds, which takes none.
        /// </summary>
        IExcelOutputArea GetTruncatedArea(int maxSize);

    }
}
