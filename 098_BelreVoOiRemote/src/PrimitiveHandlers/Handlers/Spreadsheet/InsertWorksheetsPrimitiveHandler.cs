using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.OiRemote;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// A <see cref="IPrimitiveHandler"/> for spreadsheet.insertWorksheetsFromBase64
    /// </summary>
    public class InsertWorksheetsPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// Held for the lifetime of the handler; the constructor guarantees it is never null.
        /// </summary>
        private readonly IWorksheetsFromBase64Inserter _worksheetsFromBase64Inserter;

        /// <inheritdoc />
        public string Name => "spreadsheet.insertWorksheetsFromBase64";

        /// <inheritdoc cref="InsertWorksheetsPrimitiveHandler"/>
        /// <exception cref="ArgumentNullException"><paramref name="worksheetsFromBase64Inserter"/> is null</exception>
        public InsertWorksheetsPrimitiveHandler(
            IWorksheetsFromBase64Inserter worksheetsFromBase64Inserter)
        {
            _worksheetsFromBase64Inserter = worksheetsFromBase64Inserter ?? throw new ArgumentNullException(nameof(worksheetsFromBase64Inserter));
        }

        /// <summary>
        /// Inserts the worksheets contained in a Base64-encoded xlsx file
        /// </summary>
        /// <param name="base64File">
        /// The workbook to insert
        /// </param>
        /// <param name="options">
        /// Options to apply to the worksheets being inserted.
        /// </param>
        /// <returns>
        /// A <see cref="Task{IReadOnlyCollection{string}}"/> where <see cref="Task{TResult}.Result"/> is a collection of names for the newly inserted worksheets.
        /// </returns>
        /// <exception cref="ArgumentNullPrimitiveException"><paramref name="base64File"/> is null</exception>
        public async Task<IReadOnlyCollection<string>> InvokeAsync(string base64File, InsertWorksheetPrimitiveOptions options = null)
        {
            // Only null is rejected here; an empty or malformed Base64 string is passed on and any
            // failure comes from the inserter.
            if (base64File == null) throw new ArgumentNullPrimitiveException(nameof(base64File));

            // Options are copied field by field into the utility layer's own type, so a null
            // options object or a null AddWorkbook stays null rather than being replaced by
            // defaults here.
            var result = await _worksheetsFromBase64Inserter.InsertFromBase64Async(
                base64File,
                options == null
                  ? null
                  : new InsertWorksheetOptions
                    {
                        WorkbookName = options.WorkbookName,
                        AddWorkbook = options.AddWorkbook == null
                            ? null
                            : new InsertWorksheetOptions.AddWorkbookOptions
                              {
                                  Enabled = options.AddWorkbook.Enabled,
                                  Name = options.AddWorkbook.Name
                              }
                    });

            // The result is materialised into a list so the caller receives a fixed collection of
            // inserted worksheet names, even if the inserter returns a lazy sequence.
            return result.ToList();
        }
    }
}
