/*
 * Two single-method interfaces insert worksheets and return strings. One reads base64 file content
 * asynchronously, the other reads a file name synchronously, and both accept null options.
 */
using System.Collections.Generic;
using System.Threading.Tasks;

namespace BelreVo.Utilities.Office.OiRemote.Interfaces
{
    public interface IWorksheetsFromBase64Inserter
    {
        Task<IEnumerable<string>> InsertFromBase64Async(string base64File, InsertWorksheetOptions options = null);
    }

    public interface IWorksheetsFromFileInserter
    {
        IEnumerable<string> InsertFromFileName(string sourceFileName, InsertWorksheetOptions options = null);
    }
}
