using BelreVo.SDM.Lib.Models;
using BelreVo.SDM.WPF.ViewModels;

namespace BelreVo.SDM.WPF.Model.Interface
{
    /// <summary>
    /// Provides Pdf analysis services used to send content over to other IBD applications.
    /// </summary>
    /// <seealso cref="TextSelection"/>
    /// <seealso cref="IPdfLinkable"/>
    public interface IPdfTableInfoExtractor
    {
        /// <summary>
        /// Gets the document set in this table info extractor instance.
        /// </summary>
        string DocumentPath { get; }

        /// <summary>
        /// Returns the tables count in the specified page.
        /// </summary>
        /// <param name="pageNumber">The PDF page number to retrieve the table count for.</param>
        /// <returns>The count of tables in the page.</returns>
        int TableCountInPage(int pageNumber);

        /// <summary>
        /// Computes a Pdf into xml representation in string format.
        /// </summary>
        /// <param name="pageNumber">PDF page where the table is located.</param>
        /// <param name="tableIndex">The table index.</param>
        /// <returns>xml representation in string format for the Pdf table.</returns>
        string GetPdfTableInXmlString(int pageNumber, int tableIndex);

        /// <summary>
        /// Gets the orientation of the Pdf page.
        /// </summary>
        /// <param name="pageNumber">The PDF page number.</param>
        /// <returns>A value identifying the orientation of the Pdf page.</returns>
        int PageOrientation(int pageNumber);

        /// <summary>
        /// Gets the (not normalized) page width of the specified Pdf page.
        /// </summary>
        /// <param name="pageNumber">The PDF page number to retrieve the width for.</param>
        /// <returns>The not normalized width of the Pdf page.</returns>
        float PageWidth(int pageNumber);

        /// <summary>
        /// Gets the (not normalized) page height of the specified Pdf page.
        /// </summary>
        /// <param name="pageNumber">The PDF page number to retrieve the height for.</param>
        /// <returns>The not normalized height of the Pdf page.</returns>
        float PageHeight(int pageNumber);
    }
}
